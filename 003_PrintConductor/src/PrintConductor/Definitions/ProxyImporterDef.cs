/*
 * Runs the automatic step of the activation wizard as a modal window. ShowAsWizardPage blocks in
 * ShowDialog, then returns whatever next page a handler stored in m_Mock. FillStatus locks the
 * buttons and queues LoginStatus on the dispatcher, which calls PostStatus. PostStatus sends the
 * request built by listener.activation.RateAdvisor() and listener.RestartWrapper() through
 * WebClientEx and parses the reply. An "OK" reply carries a key that is checked and saved before
 * moving to the Observer page; a failed request or an "err" reply becomes a red message plus the
 * web-form fallback. The navigation handlers each close the window and store Observer, Merchant or
 * Val as the next page.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Utils;
using Utils.Controls;
using PrintConductor.Items;
using PrintConductor.Schemes;
using Localization = Utils.Localization;

namespace PrintConductor.Definitions
{
    /// <summary>
    /// Interaction logic for ActivationAutomatically_Dialog.xaml
    /// </summary>
    public partial class ProxyImporterDef : Window, Common.Predicate
    {
        /// <summary>
        /// Main window cast to Advisor; its activation object builds the request, checks the
        /// returned key and stores it. This is null if the main window is not an Advisor.
        /// </summary>
        private Structs.Advisor listener;
        /// <summary>
        /// Next wizard page chosen by a handler and read by ShowAsWizardPage after the dialog
        /// closes; it stays null if the window is closed without any handler setting it.
        /// </summary>
        private Common.Predicate m_Mock;

        public Common.Predicate ShowAsWizardPage()
        {
            this.ShowDialog();
            // The handlers assign m_Mock after Close(), but each handler finishes before
            // ShowDialog returns here, so the value is already set when it is read.
            return m_Mock;
        }

        public ProxyImporterDef(Window instance)
        {
            Owner = instance;
            listener = Application.Current.MainWindow as Structs.Advisor;
            (Application.Current as PrintConductor.Schemes.IssuerStatusSchema).ManageValue(this, Utils.Styles.WindowChrome_Style.WindowKind.Settings);

            InitializeComponent();
            Title = String.Format(Localization.T._("{0} Activation"), "Print Conductor");
            Text_txt.Text = String.Format(Localization.T._("Your Serial Number and Authentication Number are being sent to {0} over the Internet for {1} activation. Please refer to Privacy Policy for more information."), "zenbeZo SIA", "Print Conductor");
        }

        #region Wizard Pages

        /// <summary>
        /// Кнопка "Next" - переход к завершению активации
        /// </summary>
        private void CloneStatus(object sender, RoutedEventArgs e)
        {
            // Shares FlushStatus with the successful server reply in PostStatus, so both paths end
            // on the same Observer page.
            FlushStatus();
        }

        private void FlushStatus()
        {
            Close();
            m_Mock = new PrintConductor.Serialization.Observer(Owner);
        }

        /// <summary>
        /// Кнопка "Activate Manually"
        /// </summary>
        private void UpdateStatus(object sender, RoutedEventArgs e)
        {
            Close();
            m_Mock = new Items.Merchant(Owner);
        }

        /// <summary>
        /// Кнопка "Back" - идём обратно на первую страницу формы активаци - ввод серийного номера
        /// </summary>
        private void TestStatus(object sender, RoutedEventArgs e)
        {
            Close();
            m_Mock = new Schemes.Val(Owner);
        }
        #endregion

        #region Server Requests
        private void FillStatus(object sender, RoutedEventArgs e)
        {
            Status_txt.Text = Localization.T._("Receiving activation key...");
            this.Back_btn.IsEnabled = false;
            this.Next_btn.IsEnabled = false;
            Progress_prg.Value = 50;
            // Pumps pending messages so the new status text, the disabled buttons and the
            // half-filled bar are drawn before the UI thread blocks in the request.
            Func.DoEvents();
            // Queues the request at ContextIdle instead of calling it directly, so it starts only
            // after the dispatcher has finished higher-priority work such as layout and rendering
            // of the changes above.
            this.Dispatcher.BeginInvoke(new Action(LoginStatus), System.Windows.Threading.DispatcherPriority.ContextIdle, null);
        }

        /// <summary>
        /// Отправка запроса серверу и разбор ответа сервера: перейти далее - ошибка активации
        /// </summary>
        private void PostStatus()
        {
            string response;
            // GetFile blocks the UI thread until it returns; false means there is no usable reply,
            // and this is reported as a connection failure with the web-form fallback shown.
            if (!new Utils.WebClientEx().GetFile(out response, listener.activation.RateAdvisor(), listener.RestartWrapper()))
            {
                CalcStatus();
                InitStatus();

                PrepareStatus(Localization.T._("Activation failed. Please check your Internet connection."));
            }
            else
            {
                // The status rows are collapsed on both branches before any result message is
                // shown.
                CalcStatus();

                if (response.StartsWith("OK", StringComparison.Ordinal))
                {
                    // Strips the two-character "OK" prefix, so for "OKABC123" the text passed on
                    // is "ABC123".
                    response = response.Substring(2, response.Length - 2);

                    ResolverImporter.ExporterStrategySerializer activationStatus = listener.activation.ResetAdvisor(response, 6);
                    // Only a ConvertPdf or CreatePdf result counts as a valid key; any other
                    // result stops here and nothing is saved.
                    if ((activationStatus != ResolverImporter.ExporterStrategySerializer.ConvertPdf) &&
                        (activationStatus != ResolverImporter.ExporterStrategySerializer.CreatePdf))
                    {
                        PrepareStatus(Localization.T._("Bad serial number.\nPlease contact our technical support."));
                        return;
                    }

                    // The key is saved only after it has passed the check; if saving fails, the
                    // user stays on this page with an error.
                    if (listener.activation.CollectField(response) == false)
                    {
                        PrepareStatus(Localization.T._("Error saving activation key.\nPlease contact our technical support."));
                        return;
                    }
                    FlushStatus();
                }
                else
                {
                    // Every non-OK reply shows the web-form fallback first; StartStatus then sets
                    // the message and may replace the advice text.
                    InitStatus();

                    if (!response.StartsWith("err", StringComparison.Ordinal))
                        StartStatus(ResolverImporter.InputSource.Failed);
                    else
                    {
                        int istaus;
                        // Only the single character after "err" is read: "err3" yields 3 and
                        // "err12" yields 1, while "err" alone or "errX" falls back to Failed. The
                        // digit is cast as is, and codes without a case of their own get the
                        // default unknown-error message.
                        if (response.Length < 4 || !Int32.TryParse(response.Substring(3, 1), out istaus))
                            istaus = (int)ResolverImporter.InputSource.Failed;
                        StartStatus((ResolverImporter.InputSource)istaus);
                    }
                }
            }
        }

        private void PrepareStatus(string setup)
        {
            // Used for the local failures in PostStatus; unlike StartStatus it does not touch
            // Advice_txt or the web-form panel.
            Status_txt.Foreground = Brushes.DarkRed;
            Status_txt.Text = setup;
        }

        /// <summary>
        /// Инициализация страницы { ошибка активации }
        /// </summary>
        /// <param name="info"></param>
        private void StartStatus(ResolverImporter.InputSource info)
        {
            // Maps the server's error code to a red message; only NotChecked also replaces the
            // advice text that InitStatus set just before.
            string appName = "Print Conductor 11.0";
            this.Status_txt.Foreground = Brushes.DarkRed;

            switch (info)
            {
                case ResolverImporter.InputSource.InvalidCode:
                    this.Status_txt.Text = String.Format(Localization.T._("{0} could not be activated because your serial number is not valid."),
                                                        appName);
                    break;

                case ResolverImporter.InputSource.NotChecked:
                    this.Status_txt.Text = String.Format(Localization.T._("{0} could not be activated because the payment notification for your serial number has not been received yet."),
                                                        appName);
                    this.Advice_txt.Text = String.Format(Localization.T._("Please try again in 30 minutes or try to activate {0} with the help of our web form."),
                                                        appName);
                    break;

                case ResolverImporter.InputSource.Limit:
                    this.Status_txt.Text = String.Format(Localization.T._("{0} could not be activated because the activation limit for your serial number has been exceeded."),
                                                        appName);
                    break;

                case ResolverImporter.InputSource.Wrong:
                    this.Status_txt.Text = String.Format(Localization.T._("{0} could not be activated because we could not recognize your serial number."),
                                                        appName);
                    break;

                case ResolverImporter.InputSource.Fail:
                    this.Status_txt.Text = String.Format(Localization.T._("{0} could not be activated due to an unexpected database error."),
                                                        appName);
                    break;

                default:
                    this.Status_txt.Text = String.Format(Localization.T._("{0} could not be activated due to an unknown server error."),
                                                        appName);
                    break;
            }
        }
        #endregion

        private void LoginStatus()
        {
            // Only forwards to PostStatus, giving BeginInvoke a parameterless Action to queue.
            PostStatus();
        }

        private void CalcStatus()
        {
            // Collapses the first two rows of the right panel and clears the status text; DoEvents
            // makes the change visible before the reply is processed further.
            RightPanel_grd.RowDefinitions[0].Height = new GridLength(0);
            Status_txt.Text = "";
            RightPanel_grd.RowDefinitions[1].Height = new GridLength(0);

            Func.DoEvents();
        }

        private void InitStatus()
        {
            // Offers the web form as the fallback route after a failed or rejected request.
            Advice_txt.Text = String.Format(Localization.T._("Please try to activate {0} again with the help of our web form."), "Print Conductor");
            ActivateByWebForm_grd.Visibility = Visibility.Visible;
        }
    }
}
