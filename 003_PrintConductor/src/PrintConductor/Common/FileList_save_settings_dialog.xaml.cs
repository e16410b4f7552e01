/*
 * Edits one setting, whether relative file paths are written, on a copy taken from the main window
 * when the dialog is built; only OK copies it back and closes with a true result.
 */
using System.Windows;
using Utils;
using Utils.Localization;
using Utils.Styles;

namespace PrintConductor.Common {
    /// <summary>
    /// FileList_save_settings.xaml の相互作用ロジック
    /// </summary>
    public partial class Producer : Window {

        /// <summary>
        /// Main window that owns the shared settings; the dialog assumes it is the MainWindow.
        /// </summary>
        private MainWindow _mainWindow;

        private bool _writeRelativeFilePath;


        public bool WriteRelativeFilePath {
            get {
                return _writeRelativeFilePath;
            }
            set {
                _writeRelativeFilePath = value;
            }
        }


        /// <summary>
        /// コンストラクタ
        /// </summary>
        public Producer() {
            // The as cast gives null when the main window is another type, and the read at the end
            // of the constructor would then throw.
            _mainWindow = System.Windows.Application.Current.MainWindow as MainWindow;
            (System.Windows.Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();

            WriteRelativeFilePath = _mainWindow.writeRelativeFilePath;
        }

        private void Ok_btn_Click(object sender, RoutedEventArgs e) {
            _mainWindow.writeRelativeFilePath = WriteRelativeFilePath;
            DialogResult = true;
            Close();
        }

        private void Cancel_btn_Click(object sender, RoutedEventArgs e) {
            // Writes nothing back, so the main window keeps its earlier value.
            Close();
        }
    }
}
