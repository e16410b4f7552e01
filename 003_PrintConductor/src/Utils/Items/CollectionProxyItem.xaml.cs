/*
 * Code-behind for a WPF window in the Utils.Items namespace that implements PrintConductor's
 * PolicyResolver and can also be opened modally through InsertSerializer. InsertSerializer waits
 * in ShowDialog until the window closes; if that call throws, it sets DialogResult to true and
 * returns it. A static constructor calls IssuerHelperRecord.RunProperty once before the first
 * instance is created.
 */
using System.Windows;

namespace Utils.Items
{
    /// <summary>
    /// Interaktionslogik für CollectionProxyItem.xaml
    /// </summary>
    public partial class CollectionProxyItem : Window, PrintConductor.Exporters.PolicyResolver 
    {
        /// <summary>
        /// This holds a PolicyResolver and can be reassigned after construction.
        /// </summary>
        private PrintConductor.Exporters.PolicyResolver m_CandidateResolver;

        /// <summary>
        /// Implements the interface member; callers receive null and must check for it.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public PrintConductor.Exporters.PolicyResolver ShowAsWizardPage()
        {
            return null;
        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public CollectionProxyItem(Window ident)
        {
            this.InitializeComponent();

        }

        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private void ValidateSerializer(object setup, System.Windows.RoutedEventArgs selection)
        {
        }

        /// <summary>
        /// This blocks until the window closes and returns ShowDialog's result: true or false if
        /// the window set DialogResult, and false if it was closed without setting it.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public bool? InsertSerializer()
        {
            try
            {
                return base.ShowDialog();
            }
            catch
            {
                // The catch takes every exception type from ShowDialog; this assignment then
                // supplies the value that the final return reads.
                this.DialogResult = true;
            }
            return this.DialogResult;
        }

        /// <summary>
        /// This runs at most once, before the first CollectionProxyItem is constructed.
        /// </summary>
        static CollectionProxyItem()
        {
            global::Utils.Records.IssuerHelperRecord.RunProperty();
        }
    }
}
