/*
 * A WPF window holding an observable list of CodeStatusStub entries and a SetterPredicateRule,
 * with handlers for routed events and hyperlink navigation. Each CodeStatusStub describes an item
 * by name, extensions, foreground brush and icon, and is built either from a string or from an
 * AppItemInfo. The outer and nested types each run PrepareWatcher and then DeleteWatcher in their
 * own static constructors.
 */
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Media;
using System.Windows.Navigation;
using PrintConductor.Rules;

namespace PrintConductor.Maps;

/// <summary>
/// Логика взаимодействия для Adapter.xaml
/// </summary>
public partial class Adapter : Window
{
    public class CodeStatusStub
    {
        /// <summary>
        /// These get-only auto-properties can be set only in a constructor or initializer, so an
        /// entry is fixed once it is built.
        /// </summary>
        public string Name { get; }

        public string Exts { get; }

        public SolidColorBrush ForeColor { get; }

        public ImageSource FileIconImagePath { get; }

        private bool m_PropertyPredicate;

        private string requestPredicate, m_ExpressionPredicate
            , m_MessagePredicate;
        
        #region Конструкторы

        public CodeStatusStub(string v)
        {

        }

        public CodeStatusStub(Utils.AppsInfo.AppItemInfo asset)
            {

}

        /// <summary>
        /// Runs separately from the static constructor of the outer Adapter, once, on first use of
        /// CodeStatusStub.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static CodeStatusStub()
        {
            PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
            PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
        }
        #endregion
    }

    /// <summary>
    /// ObservableCollection raises change notifications when items are added or removed, and WPF
    /// item bindings pick these up.
    /// </summary>
    private ObservableCollection<CodeStatusStub>
        m_Dispatcher;

    private SetterPredicateRule collection;



    #region Конструкторы

    public Adapter()
    {
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    static Adapter()
    {
        PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
        PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
    }
    #endregion

    private void CollectPredicate(object res, RoutedEventArgs pol)
    {
    }

    private void ReflectPredicate(object instance, RequestNavigateEventArgs counter)
    {
    }

    private void GetPredicate(object res, RoutedEventArgs result)
    {
    }

    private void LogoutPredicate(object info, RoutedEventArgs cust)
    {

    }

    private void CalculatePredicate(object init, RoutedEventArgs map)
    {


    }


    private void EnablePredicate(object i, RoutedEventArgs token)
    {



    }
}
