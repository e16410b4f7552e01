namespace PrintConductor.Consumers;

/// <summary>
/// Регистрация настраиваемых компонентов анализатора контроллера печати
/// </summary>
public class Registry    
{
    /// <summary>
    /// Private string field, separate from the log path property.
    /// </summary>
    private string _Client;

    #region Контроллер



    /// <summary>
    /// Файл протокола всех документов печати и распечаток <br/>
    /// этапов функционирования, выполняемых субъектами управления 
    /// </summary>
    public string LogFilePath
    {
        get => null;
        set { }
    }


    #endregion

    /// <summary>
    /// Runs once before the first Registry member is used, whether a static member or a new
    /// instance.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static Registry()
    {
        PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
        PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
    }
}
