/*
 * Runs the activation wizard page that fetches a key from the activation server and saves it.
 * ShowAsWizardPage shows the window modally and returns nextPage, which the button handlers set to
 * the following page just after closing; if the window is closed any other way, it stays null. On
 * load the buttons are disabled and DoAction is queued. DoAction downloads a reply, strips an "OK"
 * prefix, checks and saves the key, then moves to the finish page. Failures show a dark red
 * status.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;


namespace PrintConductor
{
    /// <summary>
    /// Interaction logic for ActivationAutomatically_Dialog.xaml
    /// </summary>
    public partial class ActivationAutomatically_Dialog : Window, IWizard_Dialog
    {
        MainWindow mainWin;

        public IWizard_Dialog ShowAsWizardPage()
        {
            this.ShowDialog();
            return nextPage;
        }
        /// <summary>
        /// Null until a handler picks the next page. Assigning it right after Close still reaches
        /// ShowAsWizardPage, because ShowDialog returns only after the running handler finishes.
        /// </summary>
        IWizard_Dialog nextPage;

        public ActivationAutomatically_Dialog(System.Windows.Window owner)
        {
            Owner = owner;
            mainWin = System.Windows.Application.Current.MainWindow as MainWindow;
            (System.Windows.Application.Current as App).SetWindowStyle(this,Utils.Styles.WindowChrome_Style.WindowKind.Dialog);

            InitializeComponent();

            Title = string.Format(Utils.Localization.T._("Program {0} Activation"), Utils.Global.thisAppName);

            
            Text_txt.Text = string.Format(Utils.Localization.T._("In the process of the connecting to the {0} network server, the program {1} can be automatically activated."), Utils.Global.companyName, Utils.Global.thisAppName);
            
        }

        private void Loaded_event(object sender, RoutedEventArgs e)
        {
            Status_txt.Text = Utils.Localization.T._("Connecting...");
            Back_btn.IsEnabled = false;
            Next_btn.IsEnabled = false;
            Progress_prg.Value = 50;
            Utils.DispatcherHelper.DoEvents();
            // DoAction is queued at ContextIdle priority so WPF renders the connecting state
            // first; the download inside it runs synchronously on the UI thread.
            this.Dispatcher.BeginInvoke(new Action(delegate() 
            { 
                DoAction(); 
            }), System.Windows.Threading.DispatcherPriority.ContextIdle, null);
            return;
        }
        private void DoAction()
        {
            Utils.WebClientEx client = new Utils.WebClientEx();
            string newKey;
            // A false return means the request failed, and newKey is then not used.
            bool success = client.GetFile(out newKey, mainWin.activation.GetUrl(), mainWin.GetUserAgent());
            if (success == false)
            {
                DelComError();
                ActivatingByWebForm();
                SetWarning(Utils.Localization.T._("ERROR: Can't connect to the activation server."));
                return;
            }

            DelComError();

            Utils.Activation.RC RC;
            if (newKey != null && newKey.StartsWith("OK", StringComparison.Ordinal))
            {
                // Strips the two-character prefix, so "OKABC123" becomes "ABC123".
                newKey = newKey.Substring(2,newKey.Length - 2);
            }
            else
            {
                // Called before SetWarning so that, for a payment error, the payment advice
                // replaces the web-form advice written here.
                ActivatingByWebForm();
                // An "ERR" reply carries its code in the one character after the prefix: "ERR3"
                // gives 3. "ERR" alone or "ERRx" maps to idErrUnknownErr. Digits that match no
                // named case get the default message.
                if (newKey != null && newKey.StartsWith("ERR", StringComparison.Ordinal))
                {
                    int iServerRC;
                    if (newKey.Length < 4 || int.TryParse(newKey.Substring(3,1), out iServerRC) == false)
                    {
                        iServerRC = (int)Utils.Activation.ServerRC.idErrUnknownErr;
                    }
                    SetWarning((Utils.Activation.ServerRC)iServerRC);
                }
                else
                {
                    SetWarning(Utils.Activation.ServerRC.idErrUnknownErr);
                }
                return;
            }
            
            // Only ActivationDisabledForThisKey or ActivationAlreadyDone from Check lets the key
            // be saved; any other result is reported as invalid.
            RC = mainWin.activation.Check(newKey, 6);
            if (RC != Utils.Activation.RC.ActivationDisabledForThisKey && RC != Utils.Activation.RC.ActivationAlreadyDone)
            {
                SetWarning(Utils.Localization.T._("You key is invalid."));
                return;
            }

            // The finish page is reached only after the key is saved.
            if (!mainWin.activation.SaveActivationKey(newKey))
            {
                SetWarning(Utils.Localization.T._("ERROR: Can't save activation key."));
                return; 
            }

            // Null arguments are acceptable because the handler does not read them.
            Button_OnClick_finish(null, null);
        }

        private void SetWarning(string text)
        {
            Status_txt.Foreground = System.Windows.Media.Brushes.DarkRed;
            Status_txt.Text = text;
        }

        /// <summary>
        /// Picks the message for a server code. Only the payment case also sets Advice_txt, and any
        /// code without a case, including idErrUnknownErr, falls to the default text.
        /// </summary>
        private void SetWarning(Utils.Activation.ServerRC ServerRC)
        {
            Status_txt.Foreground = System.Windows.Media.Brushes.DarkRed;
            switch (ServerRC)
            {
                case Utils.Activation.ServerRC.idErrSerialBlocked: Status_txt.Text = string.Format(Utils.Localization.T._("ERROR: this serial number was blocked ({0} team can't reissue this serial number)."), Utils.Global.thisAppName); break;
                case Utils.Activation.ServerRC.idErrPaymentNotReceived: Status_txt.Text = string.Format(Utils.Localization.T._("ERROR: payment was not received ({0} team has no info about payment)."), Utils.Global.thisAppName);
                    Advice_txt.Text = string.Format(Utils.Localization.T._("If you confident that payment was sent correctly, please wait up to 24 hours and then retry activation again.",""), Utils.Global.thisAppName);
                    break;
                case Utils.Activation.ServerRC.idErrActLimitExceeded: Status_txt.Text = string.Format(Utils.Localization.T._("ERROR: your serial number activation limit ({0} PCs) is exceeded."), Utils.Global.thisAppName); break;
                case Utils.Activation.ServerRC.idErrUnexpInputDataFmt: Status_txt.Text = string.Format(Utils.Localization.T._("ERROR: unexpected input data format ({0} server can't understand this data)."), Utils.Global.thisAppName); break;
                case Utils.Activation.ServerRC.idErrUnexpDBErr: Status_txt.Text = string.Format(Utils.Localization.T._("ERROR: unexpected {0} server database error occured."), Utils.Global.thisAppName); break;
                default: Status_txt.Text = string.Format(Utils.Localization.T._("ERROR: unexpected error occured during retiving of activation credentials from {0} Ltd. If this issue will be repeated over 24 hours, please contact the support team."), Utils.Global.thisAppName); break;

            }
        }

        /// <summary>
        /// Each navigation handler closes the window first and then names the next page for
        /// ShowAsWizardPage to return.
        /// </summary>
        private void GotoManuallyActivation_btn_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
            nextPage = new ActivationManually_Dialog(Owner);
        }

        private void Button_OnClick_finish(object sender, System.Windows.RoutedEventArgs e)
        {
            this.Close();
            nextPage = new ActivationFinish_Dialog(Owner);

        }

        private void Next_btn_Click(object sender, RoutedEventArgs e)
        {
            // Next goes straight to the finish page without running DoAction again.
            Button_OnClick_finish(sender,e);
        }

        private void Back_btn_Click(object sender, RoutedEventArgs e)
        {
            Close();
            nextPage = new ActivationWizard_StartPage(Owner);
        }
        /// <summary>
        /// Collapses rows 0 and 1 of RightPanel_grd to zero height and clears Status_txt, then
        /// calls DoEvents before the caller writes a new status.
        /// </summary>
        private void DelComError()
        {
            RightPanel_grd.RowDefinitions[0].Height = new GridLength(0);
            Status_txt.Text = "";
            RightPanel_grd.RowDefinitions[1].Height = new GridLength(0);
            Utils.DispatcherHelper.DoEvents();
        }
        /// <summary>
        /// Fills Advice_txt and shows ActivateByWebForm_grd. It runs on a connection failure or a
        /// reply without "OK", not when key checking or saving fails.
        /// </summary>
        private void ActivatingByWebForm()
        {
            Advice_txt.Text = string.Format(Utils.Localization.T._("You can try to do that with web-form ({0} Ltd)."), Utils.Global.thisAppName);
            ActivateByWebForm_grd.Visibility = Visibility.Visible;
        }
    }
}
