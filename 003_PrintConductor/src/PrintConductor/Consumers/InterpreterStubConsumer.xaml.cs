/*
 * A WPF window constructed from an AccountPredicateRule, exposing a Header property and one
 * routed-event handler. Its static constructor calls PrepareWatcher and then DeleteWatcher once
 * for the type.
 */
using System.Windows;
using PrintConductor.Rules;

namespace PrintConductor.Consumers;

/// <summary>
/// Interaction logic for InterpreterStubConsumer.xaml
/// </summary>
public partial class InterpreterStubConsumer : Window
{
    private AccountPredicateRule descriptor;

    private string
        _Rule;

    /// <summary>
    /// Reading Header always yields null, and assignments are dropped.
    /// </summary>
    public string Header
    {
        get
        {
            return null;
        }
        set
        {}
    }

    #region Конструкторы

    public InterpreterStubConsumer(AccountPredicateRule instance)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static InterpreterStubConsumer()
    {
        PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
        PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
    }

    private void MovePredicate(object ident, RoutedEventArgs result)
    {
    }
    #endregion
}
