using System.Windows;
using System.Windows.Controls;
using PrintConductor.Schemes;
using PrintConductor.Structs;
using Utils;
using Utils.Localization;
using Utils.Styles;

using T = Utils.Localization.T;
using IOPath = System.IO.Path;

namespace PrintConductor.Records
{
    public partial class FilePasswordProtectedDialog : Window
    {
        /// <summary>
        /// Path of file in the table cell that caused this window to appear.
        /// </summary>
        public string M_Path
        {
            // Write-only from outside; it is only used to build the message on load.
            private get { return _Path; }
            set { _Path = value; }
        }
        string _Path;

        /// <summary>
        /// Selected action
        /// </summary>
        public ActionKind PasswordProtectedFileAction
        {
            get { return _PasswordProtectedFileAction; }
            private set { _PasswordProtectedFileAction = value; }
        }
        ActionKind _PasswordProtectedFileAction;

        /// <summary>
        /// Entered Password
        /// </summary>
        public string Password
        {
            get { return _Password; }
            set { _Password = value; }
        }
        string _Password;

        Advisor Instance;

        public FilePasswordProtectedDialog()
        {
            (Application.Current as IssuerStatusSchema).ManageValue(this, WindowChrome_Style.WindowKind.FixedDialog);
            InitializeComponent();

            Instance = Application.Current.MainWindow as Advisor;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Text_txt.Text = string.Format(T._("Unable to open a password protected file:\n\"{0}\".", ""), M_Path);
        }

        /// <summary>
        /// Hides Window.ShowDialog to load the shared "skip all" flag into the checkbox before
        /// showing; reached only through this type.
        /// </summary>
        public bool? ShowDialog()
        {
            SkipPasswordProtectedFiles_cbx.IsChecked = Instance.resolver;

            return base.ShowDialog();
        }
        private void Skip_Click(object sender, RoutedEventArgs e)
        {
            PasswordProtectedFileAction = ActionKind.Skip;

            Instance.resolver = SkipPasswordProtectedFiles_cbx.IsChecked.GetValueOrDefault();

            DialogResult = true;
            Close();
        }
        private void Close_Click(object sender, RoutedEventArgs e)
        {
            PasswordProtectedFileAction = ActionKind.Close;

            Instance.resolver = SkipPasswordProtectedFiles_cbx.IsChecked.GetValueOrDefault();

            DialogResult = true;
            Close();
        }
        private void TryAgain_Click(object sender, RoutedEventArgs e)
        {
            PasswordProtectedFileAction = ActionKind.TryAgain;

            // Taken only on Try again; for Skip or Close, Password keeps whatever value it had.
            Password = SrcPwd_edt.Text;

            Instance.resolver = SkipPasswordProtectedFiles_cbx.IsChecked.GetValueOrDefault();

            DialogResult = true;
            Close();
        }
        private void SrcPwd_edt_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Try again stays disabled until some text is entered, so TryAgain always comes with a
            // non-empty password.
            TryAgain_btn.IsEnabled = !SrcPwd_edt.Text.IsNullOrEmpty();
        }

        public enum ActionKind
        {
            Skip = 0, Close = 1,
            TryAgain = 2
        }
    }
}
