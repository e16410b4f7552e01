/*
 * Shows the manual activation page of the wizard as a modal window. GetStatus fills in the serial
 * and authentication numbers from the main window's activation object, and RegisterStatus passes
 * them to the browser link as query parameters. Each edit of the activation code re-validates it
 * through ResetAdvisor and enables Next only for a ConvertPdf or CreatePdf result. RateStatus
 * validates again, saves the code with CollectField, closes the window and stores Observer as the
 * next page, while ResolveStatus stores Val. ShowAsWizardPage returns that page once ShowDialog
 * ends, or null if neither handler ran.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Utils;
using Utils.Controls;
using PrintConductor.Schemes;
using Localization = Utils.Localization;

namespace PrintConductor.Items
{
    /// <summary>
    /// Interaction logic for ActivationManually_Dialog.xaml
    /// </summary>
    public partial class Merchant : Window, Common.Predicate
    {
        private Structs.Advisor _Worker = null;
        /// <summary>
        /// Next page set by the activate or back handler; it stays null if the window closes any
        /// other way.
        /// </summary>
        private Common.Predicate @class = null;

        public Common.Predicate ShowAsWizardPage()
        {
            SearchStatus();
            return @class;
        }

        public Merchant(Window instance)
        {
            Owner = instance;
            _Worker = Application.Current.MainWindow as Structs.Advisor;
            (Application.Current as PrintConductor.Schemes.IssuerStatusSchema).ManageValue(this, Utils.Styles.WindowChrome_Style.WindowKind.Settings);

            InitializeComponent();
            Title = String.Format(Localization.T._("{0} Activation"), "Print Conductor");
            Text_txt.Text = String.Format(Localization.T._("Please take the following steps in order to activate {0} {1} installed on this computer for user \"{2}\":"),
                "Print Conductor", "11.0", Environment.UserName);
        }

        private void GetStatus(object sender, RoutedEventArgs e)
        {
            // Fills both boxes that RegisterStatus later puts into the link's query string.
            SerialNumber_edt.Text = _Worker.activation.InitAdvisor(6);
            AuthenticationNumber_edt.Text = _Worker.activation.CloneAdvisor();
        }

        /// <summary>
        /// Кнопка "Activle Software"
        /// </summary>
        private void RateStatus(object sender, RoutedEventArgs e)
        {
            // Rechecks the code at click time instead of relying on the button's enabled state; an
            // invalid code shows a message and leaves the page open.
            if (!CollectStatus())
            {
                RichMsgBox.Show(Localization.T._("Activation Code is not correct.\nPlease try again or contact support service."),
                    "", RichMsgBox.ButtonKind.OK, MessageBoxImage.Asterisk);
                return;
            }

            // Saving happens only after a successful check; on failure the page stays open so the
            // user can retry.
            if (!_Worker.activation.CollectField(ActivationCode_edt.Text))
            {
                RichMsgBox.Show(Localization.T._("Activation error: save activation key."), "", RichMsgBox.ButtonKind.OK, MessageBoxImage.Asterisk);
                return;
            }

            Close();
            @class = new PrintConductor.Serialization.Observer(Owner);
        }

        /// <summary>
        /// Кнопка "Back" - идём обратно на первую страницу формы активаци - ввод серийного номера
        /// </summary>
        private void ResolveStatus(object sender, RoutedEventArgs e)
        {
            Close();
            @class = new PrintConductor.Schemes.Val(Owner);
        }

        /// <summary>
        /// Открытие гиперссылки для ручной регистрации в адресной строке браузера
        /// </summary>
        private void RegisterStatus(object sender, System.Windows.Navigation.RequestNavigateEventArgs e)
        {
            // Each value is percent-encoded and a null box text becomes empty, so a serial "AB 12"
            // is sent as RegKey=AB%2012. The query is appended to the link's URI after a "?".
            Win32.ShellExecute(e.Uri.ToString() + "?RegKey=" + Uri.EscapeDataString(SerialNumber_edt.Text ?? "") + "&AuthID=" + Uri.EscapeDataString(AuthenticationNumber_edt.Text ?? ""));
        }

        public bool? SearchStatus()
        {
            // Sets Next from the code already in the box before the modal loop starts, since
            // PrintStatus runs only on later text changes.
            Next_btn.IsEnabled = CollectStatus();
            return ShowDialog();
        }

        /// <summary>
        /// Проверка правильности введения кода активации
        /// </summary>
        private bool CollectStatus()
        {
            // Uses the same check as PostStatus in ProxyImporterDef, so both activation routes
            // accept the same results.
            ResolverImporter.ExporterStrategySerializer activationStatus = _Worker.activation.ResetAdvisor(ActivationCode_edt.Text, 6);
            return ((activationStatus == ResolverImporter.ExporterStrategySerializer.ConvertPdf) ||
                    (activationStatus == ResolverImporter.ExporterStrategySerializer.CreatePdf));
        }

        /// <summary>
        /// Проверка введения кода активации - запуск проверки корректности кода
        /// </summary>
        private void PrintStatus(object sender, TextChangedEventArgs e)
        {
            Next_btn.IsEnabled = CollectStatus();
        }
    }
}
