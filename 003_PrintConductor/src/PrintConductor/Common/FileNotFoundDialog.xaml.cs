/*
 * Modal prompt shown when a listed file is missing, offering to skip it, close, or pick a
 * replacement. A caller sets the path with LogoutBase, shows the window through CloneBase, then
 * reads the chosen action from ConnectBase and, for Find, the new path from MapBase. Every button
 * that closes the dialog also saves the skip-missing-files checkbox into the main window's policy
 * flag.
 */
using PrintConductor.Messages;
using PrintConductor.Visitors;
using System.IO;
using System.Windows;
using Microsoft.Win32;
using Utils;
using Utils.Localization;
using Utils.Styles.WindowChrome_Style;

namespace PrintConductor.Common {
    /// <summary>
    /// FileNotFoundDialog.xaml の相互作用ロジック
    /// </summary>
    public partial class Manager : Window {

        private TaskMessage _mainWindow;

        private string _fileName;

        /// <summary>
        /// 戻り値の指定用定数
        /// </summary>
        public enum XmlSeverityType {
            Skip = 0,
            Close = 1,
            Find = 2,
        }

        public string MapBase() {
            return _fileName;
        }

        public void LogoutBase(string init) {
            _fileName = init;
        }


        /// <summary>
        /// Left at its default Skip when the window is closed by any means other than the three
        /// buttons.
        /// </summary>
        private XmlSeverityType _result;

        /// <summary>
        /// 戻り値の指定用定数
        /// </summary>
        public XmlSeverityType ConnectBase() {
            return _result;
        }

        private void SetResult(XmlSeverityType setup) {
            _result = setup;
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public Manager() {
            (System.Windows.Application.Current as RequestModelVisitor).CancelUtils(this, WindowKind.Message);
            InitializeComponent();
            _mainWindow = System.Windows.Application.Current.MainWindow as TaskMessage;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e) {
            // Runs on load, so the path must be set before CloneBase is called or the message
            // shows an empty name.
            Text_txt.Text = string.Format(T._("Unable to find the file:\n\"{0}\"."), MapBase());
        }

        /// <summary>
        /// 本ダイアログを表示します
        /// </summary>
        public bool? CloneBase() {
            // The checkbox starts from the shared flag on every showing and each closing button
            // stores it back.
            SkipMissingFiles_cbx.IsChecked = _mainWindow.policy;
            return ShowDialog();
        }

        private void Skip_Click(object sender, RoutedEventArgs e) {
            SetResult(PrintConductor.Common.Manager.XmlSeverityType.Skip);
            _mainWindow.policy = SkipMissingFiles_cbx.IsChecked.GetValueOrDefault();
            DialogResult = true;
            Close();
        }

        private void Close_Click(object sender, RoutedEventArgs e) {
            SetResult(PrintConductor.Common.Manager.XmlSeverityType.Close);
            _mainWindow.policy = SkipMissingFiles_cbx.IsChecked.GetValueOrDefault();
            DialogResult = true;
            Close();
        }

        private void FindFile_btn_Click(object sender, RoutedEventArgs e) {
            OpenFileDialog dlg = new OpenFileDialog();
            dlg.Title = T._("Add file");

            // 存在しないファイルが指定されているときはフォルダの存在を確認しその場所を設定する
            var folder = global::System.IO.Path.GetDirectoryName(MapBase());
            if (folder.FolderExists()) {
                dlg.InitialDirectory = folder;
            }

            // Cancelling the file picker returns without closing, so the prompt stays open and the
            // result is unchanged.
            if (dlg.ShowDialog() == false) {
                return;
            }

            SetResult(XmlSeverityType.Find);

            // Replaces the missing path, so MapBase now returns the picked file.
            LogoutBase(dlg.FileName);
            _mainWindow.policy = SkipMissingFiles_cbx.IsChecked.GetValueOrDefault();
            DialogResult = true;
            Close();
        }
    }
}
