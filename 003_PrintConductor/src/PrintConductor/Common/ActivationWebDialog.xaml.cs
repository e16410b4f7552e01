/*
 * Manual activation page of a wizard in which each page is a modal window that returns the next
 * page to show. It displays serial and authentication numbers from the main window's activation
 * object, and it keeps Next enabled only while the typed code passes FindAuthentication. Next
 * stores the code through CompareGlobal and moves to the finish page, while Back returns to the
 * start page. The hyperlink opens its target with both numbers appended as query parameters.
 */
using Utils.Config;
using PrintConductor.Consumers;
using PrintConductor.Messages;
using PrintConductor.Transforms;
using PrintConductor.Visitors;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;

namespace PrintConductor.Common
{
    /// <summary>
    /// Interaction logic for ActivationManually_dialog.xaml
    /// </summary>
    public partial class Database : Window, PrintConductor.Consumers.Value
    {
        /// <summary>
        /// Main application window cast to TaskMessage; its activation object backs every read,
        /// check and save on this page.
        /// </summary>
        private TaskMessage mainWindow;
        /// <summary>
        /// Stays null unless Next succeeds or Back is clicked, so closing the window any other way
        /// hands null back to the wizard driver.
        /// </summary>
        private Value nextPage;

        /// <summary>
        /// Blocks in ShowDialog until a handler closes the window, then returns the page that
        /// handler chose.
        /// </summary>
        public Value ShowAsWizardPage()
        {
            LoginWatcher();
            return nextPage;
        }

        public Database(Window value)
        {
            // Owner is set before the window is shown so the modal dialog stays tied to the window
            // that opened it.
            this.Owner = value;

            this.mainWindow = Application.Current.MainWindow as TaskMessage;

            (Application.Current as RequestModelVisitor).CancelUtils(this, Utils.Styles.WindowChrome_Style.WindowKind.MODAL);

            this.InitializeComponent();

            this.Title = string.Format(Utils.Localization.T._("{0} Activation"), "Print Conductor");
            this.Text_txt.Text = string.Format(Utils.Localization.T._("Please take the following steps in order to activate {0} {1} installed on this computer for user \"{2}\":"), "Print Conductor", string.Format("{0}.{1}", 11, 0), Environment.UserName);

        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Filled on Loaded rather than in the constructor; the 6 passed here is the same
            // argument FindAuthentication receives when validating.
            this.SerialNumber_edt.Text = this.mainWindow.activation.DisableAuthentication(6);
            this.AuthenticationNumber_edt.Text = this.mainWindow.activation.GetAuthentication();
        }

        private void Next_Click(object sender, RoutedEventArgs e)
        {
            // Validity is checked again on click before anything is saved, and an invalid code
            // keeps the dialog open for another try.
            if (this.IsActivationCodeValid() == false)
            {
                Utils.Controls.RichMsgBox.Show(Utils.Localization.T._("Activation Code is not correct.\nPlease try again or contact support service."));
                return;
            }

            // A code that passes validation can still fail to save; that case is reported
            // separately and the dialog also stays open.
            if (this.mainWindow.activation.CompareGlobal(this.ActivationCode_edt.Text) == false)
            {
                Utils.Controls.RichMsgBox.Show(Utils.Localization.T._("Activation error: save activation key."));
                return;
            }

            // Close ends the modal loop only after this handler returns, so nextPage is assigned
            // before ShowAsWizardPage reads it.
            this.Close();

            this.nextPage = new ObjectModelVisitor(this.Owner);
        }

        private void Back_Click(object sender, RoutedEventArgs e)
        {
            this.Close();

            this.nextPage = new Dictionaries.AccountContainerDic(this.Owner);
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // Each value is escaped separately, so a serial "A B" is sent as RegKey=A%20B; the
            // target address is used as if it has no query string of its own.
            Utils.Win32.ShellExecute(e.Uri.ToString() + "?RegKey=" + Uri.EscapeDataString(this.SerialNumber_edt.Text) + "&AuthID=" + Uri.EscapeDataString(this.AuthenticationNumber_edt.Text));
        }

        public bool? LoginWatcher()
        {
            // Sets the button state for the current, initially empty, code before showing; after
            // that, TextChanged keeps it current.
            this.Next_btn.IsEnabled = this.IsActivationCodeValid();
            return this.ShowDialog();
        }

        private bool IsActivationCodeValid()
        {
            BaseContainerMessage.MSBuildResult result = this.mainWindow.activation.FindAuthentication(this.ActivationCode_edt.Text, 6);
            // Only the adjustment and insert results count as a valid code; every other result
            // disables Next.
            return result == BaseContainerMessage.MSBuildResult.adjustment || result == BaseContainerMessage.MSBuildResult.insert;
        }

        private void ActivationCode_TextChanged(object sender, TextChangedEventArgs e)
        {
            this.Next_btn.IsEnabled = this.IsActivationCodeValid();
        }
    }
}
