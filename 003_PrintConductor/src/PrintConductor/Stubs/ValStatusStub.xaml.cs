/*
 * A WPF window implementing Visitor that holds a Reponse and another Visitor, with routed-event
 * handlers plus parameterless and parameterised helper methods. ShowAsWizardPage returns null, and
 * the static constructor runs PrepareWatcher and then DeleteWatcher once for the type.
 */
using System.Windows;
using PrintConductor.Adapter;
using PrintConductor.Rules;
using PrintConductor.Common;

namespace PrintConductor.Stubs;

/// <summary>
/// Interaction logic for ValStatusStub.xaml
/// </summary>
public partial class ValStatusStub : Window, PrintConductor.Adapter.Visitor
{
    private Reponse
        m_Proxy;

    private Visitor
        m_Invocation;

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public PrintConductor.Adapter.Visitor ShowAsWizardPage()
    {
        return null;
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    public ValStatusStub(Window spec)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static ValStatusStub()
    {
        PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
        PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
    }

    /// <summary>
    /// The (object, RoutedEventArgs) signature matches RoutedEventHandler. This handler and the
    /// next three can therefore be attached to routed events such as Click.
    /// </summary>
    private void ListPredicate(object task, RoutedEventArgs pred)
    {



    }

    private void OrderPredicate()
    {



    }

    private void ClonePredicate(object last, RoutedEventArgs ivk)
    {

    }

    private void ChangePredicate(object first, RoutedEventArgs vis)
    {
    }

    private void WritePredicate(object config, RoutedEventArgs cont)
    {

    }

    private void ValidatePredicate()
    {
        }
    private void StartPredicate(string setup)
    {
        }
    /// <summary>
    /// Takes a SchemaPropertyType nested in CallbackAdvisor; it is the only helper here that
    /// accepts that type.
    /// </summary>
    private void InvokePredicate(CallbackAdvisor.SchemaPropertyType task)
    {

    }

    private void CancelPredicate()
    {




    }

    private void InstantiatePredicate()
    {
        



    }

    private void PushPredicate()
    {
    }
}
