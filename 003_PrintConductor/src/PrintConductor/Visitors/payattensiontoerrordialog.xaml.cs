/*
 * Shows the name of a file that failed to print with an error description, and asks whether to
 * skip it or close. The caller sets FileName and ErrorCode and then calls ShowErrorDialog, which
 * sets the checkbox from the main window's _Getter. Each button stores the checkbox state back
 * into _Getter, records Choice and closes the window with a true dialog result.
 */
using System.Windows;
using PrintConductor.Visitors;
using Utils.Localization;
using PrintConductor.Messages;

namespace PrintConductor.Visitors
{
    /// <summary>
    /// Interaction logic for PayAttensionToErrorDialog.xaml
    /// </summary>
    public partial class PayAttentionToErrorDialog : Window
    {
        private TaskMessage _MainMessage;
        private string _fileName;
        public Utils.RC ErrorCode;

        public string FileName
        {
            get
            {
                return this._fileName;
            }
            set
            {
                this._fileName = value;
            }
        }

        public ErrorChoice Choice
        {
            get
            {
                return this._choice;
            }
            private set
            {
                this._choice = value;
            }
        }

        public PayAttentionToErrorDialog()
        {
            (Application.Current as RequestModelVisitor).CancelUtils(this, Utils.Styles.WindowChrome_Style.WindowKind.WindowFormCloseOnly);
            
            InitializeComponent();
            _MainMessage = Application.Current.MainWindow as TaskMessage;
        }

        private void window_Loaded(object sender, RoutedEventArgs e)
        {
            Text_edt.Text = string.Format(T._("The following error was encountered while printing the file:\n\"{0}\"."), FileName);
            // ERROR_DISK_FULL gets a fixed sentence about the temporary folder. Every other code
            // gets its RC description followed by a period.
            if (this.ErrorCode == Utils.RC.ERROR_DISK_FULL) Text_edt.Text += "\n\nNo enought space in temporary folder.";
            else Text_edt.Text += "\n\n" + Utils.RCExtensions.GetDescription(this.ErrorCode) + ".";
        }
            
        public bool? ShowErrorDialog()
        {
            SkipPayAttentionError_cbx.IsChecked = _MainMessage._Getter;
            return this.ShowDialog();
        }

        private void Skip_btn_Click(object sender, RoutedEventArgs e)
        {
            Choice = ErrorChoice.Skip;
            _MainMessage._Getter = SkipPayAttentionError_cbx.IsChecked.GetValueOrDefault();
            this.DialogResult = true;
            this.Close();
        }
        public enum ErrorChoice : int
        {
            Skip,
            Close
        }
        /// <summary>
        /// This field starts as Skip, the enum's zero value, so Choice reads Skip if the window is
        /// closed without pressing either button.
        /// </summary>
        private ErrorChoice _choice;

        private void Close_btn_Click(object sender, RoutedEventArgs e)
        {
            Choice = ErrorChoice.Close;
            _MainMessage._Getter = SkipPayAttentionError_cbx.IsChecked.GetValueOrDefault();
            this.DialogResult = true;
            this.Close();
        }

    }
}
