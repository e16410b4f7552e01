/*
 * Modeless search box that finds entries in the main window's file list by name and selects them.
 * Search options and a most-recent-first history of up to 16 keys live on the main window, so they
 * outlive each dialog instance, and the static flag keeps a second dialog from being shown while
 * one is open. Each Find Next resumes after the last hit and, after a miss, starts from the top
 * again.
 */
using System;
using System.Windows;
using System.Windows.Input;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Styles;

namespace PrintConductor.Messages {
    /// <summary>
    /// FindDialog.xaml の相互作用ロジック
    /// </summary>
    public partial class Tag : Window {
        /// <summary>
        /// 多重起動禁止用のフラグ
        /// </summary>
        internal static bool m_Proc = false;

        /// <summary>
        /// search, cursor
        /// </summary>
        private int _searchIndex;



        public bool CaseSensitive {
            get {
                return _mainWindow.findCaseSensitive;
            }
            set {
                _mainWindow.findCaseSensitive = value;
            }
        }

        /// <summary>
        /// Field initializers run before the constructor body, so the option properties and the
        /// history loop there can use this reference.
        /// </summary>
        private MainWindow _mainWindow = System.Windows.Application.Current.MainWindow as MainWindow;

        public bool UseWildcards {
            get {
                return _mainWindow.findUseWildcards;
            }
            set {
                _mainWindow.findUseWildcards = value;
            }
        }

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public Tag() {
            (System.Windows.Application.Current as App).SetWindowStyle(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();

            // Initialize serch wraparound information
            _searchIndex = 0;


            if (_mainWindow.findHistory.IsNullOrEmpty() == false) {


                foreach (var item in _mainWindow.findHistory) {
                    Template_cbx.Items.Add(item);
                }
            }
        }

        public void SetBase() {
            // Owner must be set before this call, since the position is computed from it: eight
            // pixels in from its right edge and 42 below its top.
            if (m_Proc) {
                return;
            }
            m_Proc = true;

            Left = Owner.Left + Owner.Width - this.Width - 8;
            this.Top = Owner.Top + 42;
            Show();
            Template_cbx.Focus();
        }

        private void Window_Closed(object sender, EventArgs e) {
            m_Proc = false;
            // Hands focus back to the main window when no dialog result was set, as with the Close
            // button.
            if (DialogResult.HasValue == false) {
                System.Windows.Application.Current.MainWindow.Focus();
            }
        }

        private void Close_btn_Click(object sender, RoutedEventArgs e) {
            Close();
        }

        private void FindNext_btn_Click(object sender, RoutedEventArgs e) {
            var key = Template_cbx.Text;
            if (key.IsNullOrEmpty()) {
                return;
            }

            // history

            // Make sure there is no way
            if (_mainWindow.findHistory == null) {
                _mainWindow.findHistory = new System.Collections.Generic.List<string>();
            }

            // remove
            while (_mainWindow.findHistory.Contains(key)) {
                _mainWindow.findHistory.Remove(key);
            }

            // insert top
            _mainWindow.findHistory.Insert(0, key);
            if (_mainWindow.findHistory.Count > 16) {
                _mainWindow.findHistory.RemoveRange(16, _mainWindow.findHistory.Count - 16);
            }

            // remove
            while (Template_cbx.Items.Contains(key)) {
                Template_cbx.Items.Remove(key);
            }
            // insert top
            Template_cbx.Items.Insert(0, key);
            // The combo box is trimmed to the same 16 entries as the stored history.
            while (Template_cbx.Items.Count > 16) {
                Template_cbx.Items.RemoveAt(Template_cbx.Items.Count - 1);
            }
            Template_cbx.Text = key;

            // Cancel the current selection
            _mainWindow.FileList.SelectedItems.Clear();

            // search
            bool flag = false;
            // The list may have shrunk since the last hit, so a stale index restarts at the top.
            if (_searchIndex >= _mainWindow.FileList.Items.Count) {
                _searchIndex = 0;
            }
            var i = _searchIndex;
            FileEntry item = null;
            for (; i < _mainWindow.FileList.Items.Count; i++) {
                item = _mainWindow.FileList.Items[i] as FileEntry;
                if (null != item) {
                    // Use Wildcard?
                    if (UseWildcards) {
                        var key2 = key;
                        if (key2.StartsWith("*") == false) {
                            key2 = "*" + key2;
                        }
                        if (key2.EndsWith("*") == false) {
                            key2 += "*";
                        }
                        flag = item.Name.IsMatchFilenameWithWildCards(key2, CaseSensitive);
                    } else {
                        flag = key.Equals(item.Name, CaseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase);
                    }
                    if (flag) {
                        break;
                    }
                }
            }
            if (flag) {
                // select
                _mainWindow.FileList.ScrollIntoView(item);
                _mainWindow.FileList.SelectedItem = item;
                _mainWindow.FileList.Focus();

                // Remember the next search position
                _searchIndex = i + 1;
            }
            if (flag == false) {
                StyledMessageBox.Show(
                    string.Format(T._("\"{0}\" not found"), key),
                    T._("Warning"),
                    StyledMessageBox.ButtonKind.OK,
                    System.Windows.MessageBoxImage.Warning
                );

                // Because I could not find it, it is good to search from the first time
                _searchIndex = 0;
            }
        }

        private void Template_cbx_PreviewKeyDown(object sender, KeyEventArgs e) {
            if (e.Key == Key.Return) {
                FindNext_btn_Click(sender, e);
                // Marked handled so Enter runs the search instead of reaching the combo box.
                e.Handled = true;
            }
        }

        private void Options_Expanded(object sender, RoutedEventArgs e) {
            // Expanding and collapsing change the height by the same amount, so the pair leaves it
            // unchanged.
            this.Height += 48;
        }

        private void Options_Collapsed(object sender, RoutedEventArgs e) {
            this.Height -= 48;
        }
    }
}
