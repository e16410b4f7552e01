/*
 * A WPF window used as a modal step that also implements Visitor. StopPredicate shows the window
 * with ShowDialog and, when the user confirms, checks the entry through CalcPredicate. If the
 * check fails, it shows a warning and returns null. The constructor calls EnableNumberPicker, and
 * the static constructor runs PrepareWatcher before DeleteWatcher once for the type.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using PrintConductor.Adapter;
using PrintConductor.Rules;

namespace PrintConductor.Composer;

/// <summary>
/// Interaction logic for ItemConfigurationComp.xaml
/// </summary>
public partial class ItemConfigurationComp : Window, Visitor
{
    private PrintConductor.Rules.Reponse
        _Wrapper;

    private Visitor mapper;

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public Visitor ShowAsWizardPage()
    {
        return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public ItemConfigurationComp(Window spec)
    {
        this.EnableNumberPicker();
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static ItemConfigurationComp()
    {
        PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
        PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
    }

    private void CustomizePredicate(object res, RoutedEventArgs vis)
    {


        }
    private void ResolvePredicate(object task, RoutedEventArgs cust)
    {


    }

    private void VisitPredicate(object i, RoutedEventArgs b)
    {
    }

    private void RatePredicate(object i
        , RequestNavigateEventArgs map)
    {
    }

    /// <summary>
    /// Returns true only when the dialog was confirmed and CalcPredicate accepted the entry. It
    /// returns false or null when the dialog was not confirmed, and null after the rejection
    /// warning. For example, ShowDialog true with CalcPredicate false shows the message and yields
    /// null.
    /// </summary>
    public bool? StopPredicate()
    {
        bool? composeResult = null;

        // The loop body runs exactly once. Each break serves as an early exit to the shared
        // return.
        do
        {
            composeResult = this./*вызов страницы*/ShowDialog();
            if (composeResult != true) break;

            if (CalcPredicate()) break;

            // The message tells the user the authorization code was not valid and asks them to
            // enter it again, checking that it was copied correctly.
            MessageBox.Show("Код авторизации оказался не действительным, пожалуйста, введите заново.\r\nВнимательно проверьте правильность введенных данных, возможно вы ошиблись при копировании",
                string.Empty, MessageBoxButton.OK, MessageBoxImage.Information);
            composeResult = null;
        } while (false);

        return composeResult;
    }

    private bool CalcPredicate()
    {
        return true;
    }

    private void PostPredicate(object res,
        TextChangedEventArgs pred)
    {
        
    }
}
