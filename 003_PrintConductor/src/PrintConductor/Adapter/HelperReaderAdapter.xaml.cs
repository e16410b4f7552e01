/*
 * A WPF window that also implements Visitor. Its static constructor runs the shared PrepareWatcher
 * and DeleteWatcher pair once for the type. Its wizard-page and predicate methods hand back null
 * to callers.
 */
using System.Windows;

namespace PrintConductor.Adapter;
/// <summary>
/// Interaction logic for HelperReaderAdapter.xaml
/// </summary>
public partial class HelperReaderAdapter : Window, Visitor
{
    private Visitor
        serializer;

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public Visitor ShowAsWizardPage()
    {
        return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public HelperReaderAdapter(Window def)
    {
    }

    /// <summary>
    /// Runs once, before the first instance is created or any static member is used, and calls
    /// PrepareWatcher before DeleteWatcher.
    /// </summary>
    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static HelperReaderAdapter()
    {
        PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
        PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
    }

    private void ExcludePredicate(object config, RoutedEventArgs token)
    {
        }

    /// <summary>
    /// Returns null rather than true or false, so a caller reading the nullable result gets neither
    /// outcome.
    /// </summary>
    public bool? ConnectPredicate()
    {
        return null;
    }
}
