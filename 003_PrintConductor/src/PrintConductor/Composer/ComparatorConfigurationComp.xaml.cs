/*
 * A WPF window built around the AccountPredicateRule passed to its constructor. It exposes Header
 * and Text string properties and several event-handler methods. Its static constructor calls
 * RepositoryConfiguration.PrepareWatcher and then DeleteWatcher once for the type.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using PrintConductor.Rules;

namespace PrintConductor.Composer;

/// <summary>
/// Interaction logic for ComparatorConfigurationComp.xaml
/// </summary>
public partial class ComparatorConfigurationComp : Window
{
    private AccountPredicateRule _Page;

    private string exception;

    private string _Factory;

    private Tuple<string,object>[] _Test;

    #region Конструкторы

    public ComparatorConfigurationComp(AccountPredicateRule asset)
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static ComparatorConfigurationComp()
    {
        PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
        PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
    }
    #endregion

    private void PatchPredicate(object var1, RoutedEventArgs ord)
    {
        }

    /// <summary>
    /// Takes ContextMenuEventArgs rather than RoutedEventArgs, so this handler suits context-menu
    /// events and not plain routed events such as Click.
    /// </summary>
    private void ConcatPredicate(object key, ContextMenuEventArgs counter)
    {
            }
    
    private void CallPredicate(object var1, RoutedEventArgs counter)
    {


    }

    private void CreatePredicate(object item, RoutedEventArgs pol)
    {

    }

    /// <summary>
    /// The getter returns null and the setter discards the value, so a value assigned to Header is
    /// not read back.
    /// </summary>
    public string Header
    {
        get
        {
            return null;
        }
        set
        {
        }
    }

    /// <summary>
    /// Behaves like Header: reading Text yields null, and assignments are dropped.
    /// </summary>
    public string Text
    {
        get
        {
            return null;
        }
        set
        {
        }
    }
}
