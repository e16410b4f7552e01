/*
 * A WPF window class holding a rich text box and OK and Cancel buttons as fields, plus a set of
 * methods shaped like routed-event, size-change and command handlers. Its InitializeComponent and
 * IComponentConnector.Connect bodies are empty, so the window loads no markup and nothing attaches
 * those methods to the controls.
 */
using PrintConductor.Consumers;
using System;
using System.Windows;
using System.Windows.Input;

namespace PrintConductor.Rules
{
    public class PropertyPredicateRule : Window, System.Windows.Markup.IComponentConnector
    {

        /// <summary>
        /// Runs once before the first instance is built or a static member is touched, calling
        /// PrepareWatcher and then DeleteWatcher in that order.
        /// </summary>
        static PropertyPredicateRule()
        {
            Common.RepositoryConfiguration.PrepareWatcher();
            Common.RepositoryConfiguration.DeleteWatcher();
        }

        public PropertyPredicateRule(string asset)
        {
        }
        private string _UtilsAdvisor;
        public ContextStubConsumer m_CandidateAdvisor;
        private bool _ManagerAdvisor;
        /// <summary>
        /// Gives true without looking at any field or control.
        /// </summary>
        public bool SearchReponse()
        {
            return true;
        }

        public void QueryReponse(bool explicitconfig)
        {
        }
        private void VerifyReponse(object res, RoutedEventArgs col)
        {
        }

        private void SortReponse(object init, SizeChangedEventArgs connection)
        {
        }

        private void CheckReponse(object def, EventArgs reg)
        {
        }
        private bool m_TagAdvisor;
        private void ManageReponse()
        {
        }

        private void SetupReponse(object def, RoutedEventArgs b)
        {
        }

        private void AddReponse(object reference, RoutedEventArgs selection)
        {
        }
#pragma warning disable CS0053,CS0108,CS0169,CS0472,CS0108,CS0108
        /// <summary>
        /// The control fields are internal so other code in the assembly can reach them, and they
        /// stay null because InitializeComponent assigns nothing.
        /// </summary>
        internal System.Windows.Controls.RichTextBox Text_edt;
        internal System.Windows.Controls.Button Cancel_btn;
        internal System.Windows.Controls.Button Ok_btn;
#pragma warning restore CS0053,CS0108,CS0169,CS0472,CS0108,CS0108

        public void InitializeComponent() {}
        void System.Windows.Markup.IComponentConnector.Connect(int next_setup, object attr) {}

        private void RemoveReponse(object param, ExecutedRoutedEventArgs cust) {}
    }
}
