/*
 * Per-file error dialog shown while printing: the caller sets the file name and error code, opens
 * it through SetupInterpreter and afterwards reads the chosen action with ExcludeInterpreter. The
 * skip-errors checkbox is loaded from and written back to the main window's reader flag, so the
 * choice carries over to the next dialog.
 */
using System.Windows;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Styles;
using PrintConductor.Structs;
using PrintConductor.Records;
using PrintConductor.Schemes;

namespace PrintConductor.Definitions
{
    public partial class UtilsImporterDef
    {
        private PrintConductor.Structs.Advisor _mainWindow;
        private string _fileName;

        public string QueryInterpreter()
        {
            return _fileName;
        }

        public void ReflectInterpreter(string info)
        {
            _fileName = info;
        }

        public Utils.RC _ProxyWrapper;

        public enum OleValues
        {
            Skip,
            Close,
        }

        /// <summary>
        /// Left at the enum default Skip if the window is closed without either button.
        /// </summary>
        private OleValues _action;

        public OleValues ExcludeInterpreter()
        {
            return _action;
        }

        private void SetAction(OleValues value)
        {
            _action = value;
        }

        public UtilsImporterDef()
        {
            ((IssuerStatusSchema) Application.Current).ManageValue(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();

            _mainWindow = Application.Current.MainWindow as PrintConductor.Structs.Advisor;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Text_edt.Text = string.Format(T._(
                "The following error was encountered while printing the file:\n\"{0}\"."), QueryInterpreter());

            // Out-of-space has its own fixed sentence; every other code appends its description
            // followed by a period.
            if (_ProxyWrapper == Utils.RC.PCOutOfSpace)
                Text_edt.Text += "\n\nNo enought space in temporary folder.";
            else
                Text_edt.Text += "\n\n" + _ProxyWrapper.GetDescription() + ".";
        }

        public bool? SetupInterpreter()
        {
            // Must be used instead of a bare ShowDialog so the checkbox reflects the current flag.
            SkipPayAttentionError_cbx.IsChecked = _mainWindow.reader;

            return ShowDialog();
        }

        private void Skip_Click(object sender, RoutedEventArgs e)
        {
            SetAction(OleValues.Skip);
            // A null (indeterminate) checkbox state counts as false.
            _mainWindow.reader = SkipPayAttentionError_cbx.IsChecked == true;

            DialogResult = true;

            Close();
        }

        private void Close_Click(object sender, RoutedEventArgs e)
        {
            SetAction(OleValues.Close);
            _mainWindow.reader = SkipPayAttentionError_cbx.IsChecked == true;

            DialogResult = true;

            Close();
        }
    }
}
