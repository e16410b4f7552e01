/*
 * Start page of the activation wizard: it shows as a modal window and returns the next page to the
 * wizard driver. A radio choice selects between the automatic activation page and the manual
 * Database page, and closing the window without clicking Next returns null.
 */
using PrintConductor.Consumers;
using PrintConductor.Visitors;
using System.Windows;
using System.Windows.Controls;

namespace PrintConductor.Dictionaries
{
    /// <summary>
    /// Interaction logic for ActivationWizard_StartPage.xaml
    /// </summary>

    public partial class AccountContainerDic : Window, Value
    {
        private Value nextPage;
        public Value ShowAsWizardPage()
        {
            this.ShowDialog();
            return nextPage;
        }

        public AccountContainerDic(Window v)
        {
            this.Owner = v;

            (Application.Current as RequestModelVisitor).CancelUtils(this, Utils.Styles.WindowChrome_Style.WindowKind.MODAL);

            this.InitializeComponent();

            this.Title = string.Format(Utils.Localization.T._("{0} Activation"), "Print Conductor");
            this.Text_txt.Text = string.Format(Utils.Localization.T._("Please take a few moments to activate your copy of {0}. Activation protects {0} from illegal distribution and helps ensure that you have a genuine copy of the software."), "Print Conductor");
        }

        private void Next_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
            // An unset radio state (IsChecked null) is treated as choosing automatic activation.
            if (this.GetActivationCodeAutomatically_rbt.IsChecked ?? true)
                this.nextPage = new FieldComparatorConsumer(this.Owner);
            else
                this.nextPage = new Common.Database(this.Owner);

        }
    }
}
