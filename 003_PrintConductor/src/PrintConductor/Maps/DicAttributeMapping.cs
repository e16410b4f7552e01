/*
 * A WPF window whose constructor only loads its markup. Its two RoutedEventArgs handlers have
 * empty bodies, and ForgotDic returns null whatever strings it gets. The static constructor calls
 * PrepareWatcher and then DeleteWatcher once, before the window type is first used.
 */
using System.Runtime.CompilerServices;
using System.Windows;
using PrintConductor.Common;

namespace PrintConductor.Maps
{
    public partial class DicAttributeMapping : Window
    {

        string m_SchemaStub;
        string procStub;

        private bool m_EventStatus = false;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public DicAttributeMapping()
        {
            InitializeComponent();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void DefineDic(object sender, RoutedEventArgs token)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool? ForgotDic(string init, string cust)
        {
            // A null bool? is neither true nor false, so a caller's check such as result == true
            // fails for every pair of arguments.
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SetDic(object i, RoutedEventArgs token)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static DicAttributeMapping()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }
    }
}
