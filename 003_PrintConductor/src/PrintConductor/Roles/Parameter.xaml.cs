/*
 * A WPF window that acts as a Visitor wizard step and is created from another Window.
 * ShowAsWizardPage returns null, and the static constructor calls PrepareWatcher and then
 * DeleteWatcher once for the type.
 */
using System.Windows;

using PrintConductor.Rules;
using PrintConductor.Adapter;
using PrintConductor.Common;
using PrintConductor.Stubs;

namespace PrintConductor.Roles;

/// <summary>
/// Interaction logic for Parameter.xaml
/// </summary>
public partial class Parameter : Window, PrintConductor.Adapter.Visitor
{
    private Visitor m_Database;

    /// <summary>
    /// NoInlining stops the JIT from inlining this method, so it stays a distinct call frame.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public PrintConductor.Adapter.Visitor ShowAsWizardPage()
    {
        return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public Parameter(Window def)
    {}

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static Parameter()
    {
        PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
        PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
    }

    #region Boomda
    private void ViewPredicate(object asset, RoutedEventArgs connection)
    {
    }

    #endregion
}
