/*
 * Shows the closing thank-you page of the activation wizard as a modal window. ShowAsWizardPage
 * fills the text and blocks in ShowDialog through PublishStatus, then returns m_Server as the next
 * page. The done handler only closes the window and stores nothing.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using PrintConductor.Schemes;
using Localization = Utils.Localization;

namespace PrintConductor.Serialization
{
    /// <summary>
    /// Interaction logic for ActivationFinish_Dialog.xaml
    /// </summary>
    public partial class Observer : Window, Common.Predicate
    {
        private Common.Predicate m_Server;

        public Common.Predicate ShowAsWizardPage()
        {
            PublishStatus();
            return m_Server;
        }

        public Observer(Window item)
        {
            // Setting Owner keeps this dialog above the window that started the wizard.
            Owner = item;
            (Application.Current as PrintConductor.Schemes.IssuerStatusSchema).ManageValue(this, Utils.Styles.WindowChrome_Style.WindowKind.Settings);

            InitializeComponent();
            Title = String.Format(Localization.T._("{0} Activation"), "Print Conductor");
        }

        /// <summary>
        /// Кнопка "Done": закрыть форму и заново настроить интерфейс.
        /// </summary>
        private void NewStatus(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        public bool? PublishStatus()
        {
            Text_txt.Text = String.Format(Localization.T._("Thank You! We appreciate you taking the time to activate {0} software."), "Print Conductor");
            return ShowDialog();
        }
    }
}
