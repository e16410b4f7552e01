using System.Windows;
using System.Windows.Controls;
using Microsoft.Win32;
using PrintConductor.Schemes;
using PrintConductor.Structs;
using Utils;
using Utils.Localization;
using Utils.Styles;

using T = Utils.Localization.T;
using IOPath = System.IO.Path;

namespace PrintConductor.Classes
{
    public partial class FileNotFoundDialog : Window
    {
        /// <summary>
        /// Path of file in the table cell that caused this window to appear.
        /// </summary>
        public string M_Path
        {
            get { return m_Path; }
            set { m_Path = value; }
        }
        private string m_Path;

        /// <summary>
        /// Selected action
        /// </summary>
        public ActionKind FileNotFoundAction
        {
            get { return _FileNotFoundAction; }
            private set { _FileNotFoundAction = value; }
        }
        private ActionKind _FileNotFoundAction;

        Advisor Instance;

        public FileNotFoundDialog()
        {
            (Application.Current as IssuerStatusSchema).ManageValue(this, WindowChrome_Style.WindowKind.FixedDialog);
            InitializeComponent();

            // Set after InitializeComponent; ShowDialog and every button handler read and write
            // the shared skip flag through it.
            Instance = Application.Current.MainWindow as Advisor;
        }

        void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Runs on Loaded, so M_Path must be assigned before the dialog is shown or the message
            // shows an empty path.
            Text_txt.Text = string.Format(T._("Unable to find the file:\n\"{0}\".", ""), M_Path);
        }
        /// <summary>
        /// Hides Window.ShowDialog so the checkbox is refreshed from the shared flag on every
        /// display; callers must hold this type, not Window, for the refresh to happen.
        /// </summary>
        public bool? ShowDialog()
        {
            SkipMissingFiles_cbx.IsChecked = Instance._Template;

            return base.ShowDialog();
        }
        private void Skip_Click(object sender, RoutedEventArgs e)
        {
            FileNotFoundAction = ActionKind.Skip;

            // Each button that closes the dialog stores the checkbox back, so the "skip all"
            // choice persists whichever action is picked.
            Instance._Template = SkipMissingFiles_cbx.IsChecked.GetValueOrDefault();

            DialogResult = true;
            Close();
        }
        private void Close_Click(object sender, RoutedEventArgs e)
        {
            FileNotFoundAction = ActionKind.Close;

            Instance._Template = SkipMissingFiles_cbx.IsChecked.GetValueOrDefault();

            DialogResult = true;
            Close();
        }
        private void FindFile_Click(object sender, RoutedEventArgs e)
        {
            var dlg = new OpenFileDialog
            {
                Title = T._("Add file", "")
            };

            // The picker opens in the missing file's folder only when that folder still exists;
            // otherwise the default start folder is used.
            var d = IOPath.GetDirectoryName(M_Path);
            if (FSExtensions.FolderExists(d))
                dlg.InitialDirectory = d;
            var ok = dlg.ShowDialog();
            // Cancelling the picker returns without closing, so the user can still choose Skip or
            // Close.
            if (ok == false)
                return;

            FileNotFoundAction = ActionKind.Find;
            // With Find, M_Path now holds the newly chosen file and callers should read it from
            // here.
            M_Path = dlg.FileName;

            Instance._Template = SkipMissingFiles_cbx.IsChecked.GetValueOrDefault();

            DialogResult = true;
            Close();
        }

        public enum ActionKind
        {
            Skip = 0, Close = 1,
            Find = 2
        }
    }
}
