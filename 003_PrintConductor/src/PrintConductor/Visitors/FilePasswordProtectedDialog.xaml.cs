/*
 * Modal prompt shown when a file is password protected, letting the user skip it, close, or enter
 * a password to try again. A caller passes the path through AssetBase, shows the window with
 * ViewBase, then reads the action from InsertBase and, for Input, the text from Password. Every
 * closing button stores the skip-protected-files checkbox into the main window's resolver flag.
 */
using PrintConductor.Messages;
using PrintConductor.Visitors;
using System.Windows;
using Utils;
using Utils.Localization;
using Utils.Styles.WindowChrome_Style;

namespace PrintConductor.Visitors {
    /// <summary>
    /// FilePasswordProtectedDialog.xaml の相互作用ロジック
    /// </summary>
    public partial class Candidate : Window {

        private TaskMessage _mainWindow;

        private string _fileName;

        private string GetFileName() {
            return _fileName;
        }

        public void AssetBase(string instance) {
            _fileName = instance;
        }

        private string _password;

        public string Password {
            get {
                return _password;
            }
            set {
                _password = value;
            }
        }

        public enum FilterContainerDic {
            Skip = 0,
            Close = 1,
            Input = 2,
        }

        /// <summary>
        /// Stays at its default Skip if the window closes without one of the three buttons.
        /// </summary>
        private FilterContainerDic _result;


        public FilterContainerDic InsertBase() {
            return _result;
        }

        private void SetResult(FilterContainerDic ident) {
            _result = ident;
        }

        /// <summary>
        /// constructor
        /// </summary>
        public Candidate() {
            (System.Windows.Application.Current as RequestModelVisitor).CancelUtils(this, WindowKind.Message);
            InitializeComponent();
            _mainWindow = System.Windows.Application.Current.MainWindow as TaskMessage;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e) {
            // Formatted on load, so AssetBase must run before ViewBase or the name shows blank.
            Text_txt.Text = string.Format(T._("Unable to open a password protected file:\n\"{0}\"."), GetFileName());
        }

        /// <summary>
        /// ダイアログを表示します
        /// </summary>
        public bool? ViewBase() {
            // Shown from the shared flag on each call and written back by each closing button.
            SkipPasswordProtectedFiles_cbx.IsChecked = _mainWindow.resolver;

            return ShowDialog();
        }

        private void Skip_Click(object sender, RoutedEventArgs e) {
            SetResult(FilterContainerDic.Skip);
            _mainWindow.resolver = SkipPasswordProtectedFiles_cbx.IsChecked.GetValueOrDefault();
            DialogResult = true;
            Close();
        }

        private void Close_Click(object sender, RoutedEventArgs e) {
            SetResult(FilterContainerDic.Close);
            _mainWindow.resolver = SkipPasswordProtectedFiles_cbx.IsChecked.GetValueOrDefault();
            DialogResult = true;
            Close();
        }

        private void TryAgain_btn_Click(object sender, RoutedEventArgs e) {
            SetResult(FilterContainerDic.Input);
            // The password is captured only on this path; after Skip or Close it keeps whatever
            // value it had.
            Password = SrcPwd_edt.Text;
            _mainWindow.resolver = SkipPasswordProtectedFiles_cbx.IsChecked.GetValueOrDefault();

            DialogResult = true;
            Close();
        }

        /// <summary>
        /// パスワードが入力されるたびに[OK]ボタンの有効/無効を切り替える.
        /// </summary>
        private void SrcPwd_edt_TextChanged(object sender, System.Windows.Controls.TextChangedEventArgs e) {
            // Re-evaluated on every edit: Try Again is enabled only while the box holds some text.
            TryAgain_btn.IsEnabled = !string.IsNullOrEmpty(SrcPwd_edt.Text);
        }
    }
}
