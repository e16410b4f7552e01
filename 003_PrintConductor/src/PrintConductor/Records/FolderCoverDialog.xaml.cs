using System.Windows;
using PrintConductor.Schemes;
using PrintConductor.Structs;
using Utils.Localization;
using Utils.Styles;

using T = Utils.Localization.T;

namespace PrintConductor.Records
{
    public partial class FolderCoverDialog : Window
    {
        /// <summary>
        /// Action
        /// </summary>
        public ActionKind Action
        {
            get { return _Action; }
            private set { _Action = value; }
        }
        /// <summary>
        /// Defaults to Close, so a window closed without clicking a button reads as cancelled
        /// printing.
        /// </summary>
        ActionKind _Action = ActionKind.Close;

        readonly Advisor Instance;

        public FolderCoverDialog()
        {
            Instance = Application.Current.MainWindow as Advisor;

            (Application.Current as IssuerStatusSchema).ManageValue(this, WindowChrome_Style.WindowKind.FixedDialog);
            InitializeComponent();

            Text_txt.Text = T._("The \"Print folder cover page\" feature you have checked works only when files are unsorted, sorted manually, or sorted by Folder Path.", "");
            DisableSortAndPrint_txt.Text = T._("Disable \"Print folder cover page\" and print", "");
        }
        private void DisableAndContinue_Click(object sender, RoutedEventArgs e)
        {
            // Skip means the cover-page feature is turned off and printing goes on; the caller
            // carries this out.
            Action = ActionKind.Skip;

            DialogResult = true;
            Close();
        }
        private void CorrectUsingManualSorting_Click(object sender, RoutedEventArgs e)
        {
            Action = ActionKind.SortManually;

            DialogResult = true;
            Close();
        }
        private void CancelPrinting_Click(object sender, RoutedEventArgs e)
        {
            Action = ActionKind.Close;

            DialogResult = true;
            Close();
        }

        public enum ActionKind
        {
            Skip = 0, SortManually = 1,
            Close = 2
        }
    }
}
