/*
 * Final page of the activation wizard that shows a thank-you message in a modal window. Its
 * nextPage is never assigned, so ShowAsWizardPage always returns null, which ends the chain of
 * pages.
 */
using PrintConductor.Consumers;
using PrintConductor.Transforms;
using PrintConductor.Visitors;
using System.Windows;
using System.Windows.Controls;

namespace PrintConductor.Visitors
{
    /// <summary>
    /// Interaction logic for ActivationFinish_dialog.xaml
    /// </summary>
    public partial class ObjectModelVisitor : Window, PrintConductor.Consumers.Value
    {
        private Value nextPage;
        public Value ShowAsWizardPage()
        {
            WriteWatcher();
            return nextPage;
        }

        public ObjectModelVisitor(Window instance)
        {
            this.Owner = instance;

            (Application.Current as RequestModelVisitor).CancelUtils(this, Utils.Styles.WindowChrome_Style.WindowKind.MODAL);

            this.InitializeComponent();

            this.Title = string.Format(Utils.Localization.T._("{0} Activation"), "Print Conductor");
        }

        private void Finish_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// The message text is set on every call, just before the window is shown, and ShowDialog's
        /// result is passed straight back to the caller.
        /// </summary>
        public bool? WriteWatcher()
        {
            this.Text_txt.Text = string.Format(Utils.Localization.T._("Thank You! We appreciate you taking the time to activate {0} software."), "Print Conductor");
            return this.ShowDialog();
        }
    }
}
