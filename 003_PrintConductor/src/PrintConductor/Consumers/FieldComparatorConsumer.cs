/*
 * Runs the online activation step in a chain of modal wizard pages. Once the window has loaded, it
 * queues Activate at idle priority. Activate fetches a reply through WebClientEx, using values
 * from the main window's activation object and CalculateContainer. A reply that starts with "OK"
 * is checked and stored, and then the dialog closes and moves to the next page; any other outcome
 * leaves the dialog open with a dark red status. Each button handler, and a successful activation,
 * closes the window and sets m_NextPage, which ShowAsWizardPage returns once ShowDialog ends.
 */
using System;
using System.Windows;
using System.Windows.Media;
using Utils;
using Utils.Localization;
using Utils.Styles;
using PrintConductor.Common;
using PrintConductor.Dictionaries;
using PrintConductor.Messages;
using PrintConductor.Visitors;
using TaskProcessor.Communicator;

namespace PrintConductor.Consumers
{
    /// <summary>
    /// Activation dialog by the Internet
    /// </summary>
    public partial class FieldComparatorConsumer : Window, Value
    {
        /// <summary>
        /// This is the main window cast to TaskMessage, and it is null if the main window is
        /// another type. Its activation object builds the request and checks and stores the reply.
        /// </summary>
        private readonly TaskMessage m_Main;
        // Page to show after this one is closed
        private Value m_NextPage;

        /// <summary>
        /// Returns a value for the "return to" navigation
        /// </summary>
        /// <returns></returns>
        public Value ShowAsWizardPage()
        {
            ShowDialog();
            // Holds whichever page the closing handler chose. It stays null if the window closes
            // without a button handler or a successful activation setting it.
            return m_NextPage;
        }

        #region Window-related

        /// <summary>
        /// Ctor
        /// </summary>
        /// <param name="owner">Who was the parent window?</param>
        public FieldComparatorConsumer(Window owner)
        {
            Owner = owner;
            m_Main = Application.Current.MainWindow as TaskMessage;

            (Application.Current as RequestModelVisitor).CancelUtils(this, WindowChrome_Style.WindowKind.Modal);

            InitializeComponent();

            // Settings texts
            Title = string.Format(T._("{0} Activation"), "Print Conductor");
            Text_txt.Text = string.Format(T._("Your Serial Number and Authentication Number are being sent to {0} over the Internet for {1} activation. Please refer to Privacy Policy for more information."),
                "zenbeZo SIA", "Print Conductor");
        }

        private void Next_Click(object sender, RoutedEventArgs e)
        {
            GoToNextPage();
        }

        /// <summary>
        /// Shared by the Next button and a successful Activate, so both lead to the same
        /// ObjectModelVisitor page on the same owner.
        /// </summary>
        private void GoToNextPage()
        {
            Close();
            m_NextPage = new ObjectModelVisitor(Owner);
        }

        private void ManualActivation_Click(object sender, RoutedEventArgs e)
        {
            // Go to the manual activation
            Close();
            m_NextPage = new Database(Owner);
        }

        private void Back_Click(object sender, RoutedEventArgs e)
        {
            // Button "Back"
            Close();
            m_NextPage = new AccountContainerDic(Owner);
        }
        #endregion

        #region Private methods
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Status_txt.Text = T._("Receiving activation key...");
            Back_btn.IsEnabled = false;
            Next_btn.IsEnabled = false;
            Progress_prg.Value = 50;
            Func.DoEvents();
            // ContextIdle ranks below rendering, so StartActivation runs only after pending layout
            // and render work, and the disabled buttons and half-filled progress bar show first.
            Dispatcher.BeginInvoke(new System.Action(StartActivation),
                System.Windows.Threading.DispatcherPriority.ContextIdle, null);
        }

        private void Activate()
        {
            string result;
            // A false return means no reply arrived; otherwise the reply text comes back through
            // result.
            if (new WebClientEx().GetFile(out result, m_Main.activation.CustomizeAuthentication(),
                    m_Main.CalculateContainer()) == false)
            {
                // No response
                HideProgress();
                ShowWebFormAdvice();
                ShowError(T._("Activation failed. Please check your Internet connection."));
                return;
            }
            // Successfully received
            HideProgress();
            // The prefix check is ordinal and case-sensitive: "OKxyz" succeeds with the payload
            // "xyz", while "okxyz" goes to the else branch and, lacking "err", is reported as
            // PublisherBase.Other.
            if (result.StartsWith("OK", StringComparison.Ordinal))
            {
                // Remove "OK" from the result, this is not necessary
                result = result.Substring(2, result.Length - 2);
                var code = m_Main.activation.FindAuthentication(result);
                // Only OK and Changed are accepted; any other verdict stops before anything is
                // stored.
                if (code != BaseContainerMessage.MSBuildResult.OK && code != BaseContainerMessage.MSBuildResult.Changed)
                {
                    ShowError(T._("Bad serial number.\nPlease contact our technical support."));
                    return;
                }

                // Put new auth code
                if (m_Main.activation.CompareGlobal(result) == false)
                {
                    // Like the other failures, this leaves the window open and m_NextPage unset.
                    ShowError(T._("Error saving activation key.\nPlease contact our technical support."));
                    return;
                }

                GoToNextPage();
            }
            else
            {
                // The advice is set before ShowServerError, so the Waiting case can overwrite
                // Advice_txt with its retry wording.
                ShowWebFormAdvice();
                if (result.StartsWith("err", StringComparison.Ordinal))
                {
                    // Get error code
                    if (result.Length < 4 || int.TryParse(result.Substring(3, 1), out int errCode) == false)
                        errCode = 5;
                    // Only the fourth character is parsed: "err3" gives 3 and "err12" gives 1,
                    // while "err" (too short) or "errX" (not a digit) falls back to 5. A number
                    // with no matching case below gets the default text.
                    ShowServerError((BaseContainerMessage.PublisherBase)errCode);
                }
                else
                {
                    // It's unexpected error... lets generate something standard
                    ShowServerError(BaseContainerMessage.PublisherBase.Other);
                }
            }
        }

        private void ShowError(string text)
        {
            Status_txt.Foreground = Brushes.DarkRed;
            Status_txt.Text = text;
        }

        /// <summary>
        /// The status is always painted dark red; only the Waiting case also replaces the advice
        /// text.
        /// </summary>
        private void ShowServerError(BaseContainerMessage.PublisherBase error)
        {
            Status_txt.Foreground = Brushes.DarkRed;
            switch (error)
            {
                default:
                    Status_txt.Text = string.Format(T._("{0} could not be activated due to an unknown server error."), "Print Conductor");
                    break;
                case BaseContainerMessage.PublisherBase.Failed:
                    Status_txt.Text = string.Format(T._("{0} could not be activated because your serial number is not valid."), "Print Conductor");
                    break;
                case BaseContainerMessage.PublisherBase.Waiting:
                    Status_txt.Text = string.Format(T._("{0} could not be activated because the payment notification for your serial number has not been received yet."), "Print Conductor");
                    Advice_txt.Text = string.Format(T._("Please try again in 30 minutes or try to activate {0} with the help of our web form."), "Print Conductor");
                    break;
                case BaseContainerMessage.PublisherBase.Exceeded:
                    Status_txt.Text = string.Format(T._("{0} could not be activated because the activation limit for your serial number has been exceeded."), "Print Conductor");
                    break;
                case BaseContainerMessage.PublisherBase.Key:
                    Status_txt.Text = string.Format(T._("{0} could not be activated because we could not recognize your serial number."), "Print Conductor");
                    break;
                case BaseContainerMessage.PublisherBase.DB:
                    Status_txt.Text = string.Format(T._("{0} could not be activated due to an unexpected database error."), "Print Conductor");
                    break;
            }
        }

        private void StartActivation()
        {
            Activate();
        }

        /// <summary>
        /// Collapses the right panel's first two rows and clears the status; both the no-reply and
        /// the reply paths call it right after GetFile.
        /// </summary>
        private void HideProgress()
        {
            RightPanel_grd.RowDefinitions[0].Height = new GridLength(0);
            Status_txt.Text = "";
            RightPanel_grd.RowDefinitions[1].Height = new GridLength(0);
            Func.DoEvents();
        }
        /// <summary>
        /// Called on the no-reply and server-error paths, but not when a received key fails
        /// validation or saving.
        /// </summary>
        private void ShowWebFormAdvice()
        {
            Advice_txt.Text = string.Format(T._("Please try to activate {0} again with the help of our web form."), "Print Conductor");
            ActivateByWebForm_grd.Visibility = Visibility.Visible;
        }
        #endregion
    }
}
