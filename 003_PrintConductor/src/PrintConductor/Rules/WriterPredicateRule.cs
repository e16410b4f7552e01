/*
 * A WPF window, constructed from a Reponse.RefAttributeMapping, that loads its markup. Its two
 * RoutedEventArgs handlers are empty, WriteDic reports true, and ValidateDic returns null for any
 * item. The static constructor calls PrepareWatcher and then DeleteWatcher once, before first use.
 */
using System.Runtime.CompilerServices;
using System.Windows;
using PrintConductor.Common;

namespace PrintConductor.Rules
{
    public partial class WriterPredicateRule : Window
    {
        Reponse _ConsumerStatus;

        private bool _QueueStatus = false;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public WriterPredicateRule(Reponse.RefAttributeMapping res)
        {
            InitializeComponent();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void CloneDic(object info, RoutedEventArgs col)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ChangeDic(object config, RoutedEventArgs pred)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool WriteDic()
        {
            return true;
        }

        /// <summary>
        /// A null result gives the caller no message text, whatever the item holds and whether the
        /// item itself is null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private string ValidateDic(Reponse.RefAttributeMapping item)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static WriterPredicateRule()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }
    }
}
