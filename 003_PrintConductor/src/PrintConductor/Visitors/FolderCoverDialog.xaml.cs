/*
 * Modal warning that the folder cover page option needs unsorted, manually sorted or folder-path
 * order, asking whether to stop, print with the option disabled, or close. The caller shows it and
 * reads the choice from OrderBase.
 */
using System.Windows;
using Utils;
using Utils.Localization;
using Utils.Styles;

namespace PrintConductor.Visitors {
    /// <summary>
    /// FolderCoverDialog.xaml の相互作用ロジック
    /// </summary>
    public partial class ComparatorContainer : Window {

        private readonly MainWindow _mainWindow;

        public enum InterpreterBase {
            Stop = 0,
            DisableSort = 1,
            Close = 2
        }

        /// <summary>
        /// Starts as Close, so a window dismissed without any button reports Close rather than
        /// Stop, the zero value.
        /// </summary>
        private InterpreterBase _result = InterpreterBase.Close;

        public InterpreterBase OrderBase() {
            return _result;
        }

        private void SetResult(InterpreterBase init) {
            _result = init;
        }

        public ComparatorContainer() {
            _mainWindow = System.Windows.Application.Current.MainWindow as MainWindow;

            (System.Windows.Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();

            // Texts are set after InitializeComponent, since the named controls exist only from
            // then on.
            Text_txt.Text =
                T._(
                    "The \"Print folder cover page\" feature you have checked works only when " +
                    "files are unsorted, sorted manually, or sorted by Folder Path."
                );
            DisableSortAndPrint_txt.Text =
                T._(
                    "Disable \"Print folder cover page\" and print"
                );
        }

        private void Stop_Click(object sender, RoutedEventArgs e) {
            SetResult(InterpreterBase.Stop);
            DialogResult = true;
            Close();
        }

        private void DisableAndPrint_Click(object sender, RoutedEventArgs e) {
            // Only reports the choice; turning the option off is left to whoever reads OrderBase.
            SetResult(InterpreterBase.DisableSort);
            DialogResult = true;
            Close();
        }

        private void Close_Click(object sender, RoutedEventArgs e) {
            SetResult(InterpreterBase.Close);
            DialogResult = true;
            Close();
        }
    }
}
