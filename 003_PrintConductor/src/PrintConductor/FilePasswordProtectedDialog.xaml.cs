/*
 * Asks what to do about a password-protected file: skip it, take the Close result, or try again
 * with a typed password. Filepath is set by the caller and shown in the message on load. Each
 * button sets Res, writes the checkbox to the main window's SkipPasswordProtectedFiles and closes
 * with DialogResult true. ShowDialog first loads the checkbox from that setting, so the choice
 * carries over between files.
 */
using System.Windows;
using System.Windows.Controls;
using Utils;
using Utils.Localization;

namespace PrintConductor
{
    public partial class FilePasswordProtectedDialog : Window
    {
        #region Properties

        /// <summary>
        /// Write-only from outside; the only reader is the Loaded handler, so it must be set before
        /// the dialog is shown.
        /// </summary>
        public string Filepath
        {
            private get;
            set;
        }

        public Result Res
        {
            get;
            private set;
        }

        /// <summary>
        /// Set from the text box only by TryAgain; other results leave whatever the caller put
        /// here.
        /// </summary>
        public string Password
        {
            get;
            set;
        }

        #endregion
        #region Construction

        public FilePasswordProtectedDialog()
        {
            ( Application.Current as App ).SetWindowStyle( this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog );

            InitializeComponent();
            mw = Application.Current.MainWindow as MainWindow;
        }

        #endregion
        #region Handler events

        private void FilePasswordProtectedDialog_Loaded( object sender, RoutedEventArgs e )
        {
            Text_txt.Text = string.Format( T._( "#[RU]Файл {0} защищён паролем!" ), Filepath );
        }

        /// <summary>
        /// Hides Window.ShowDialog, so the checkbox is initialised only when called through a
        /// FilePasswordProtectedDialog reference.
        /// </summary>
        public new bool? ShowDialog()
        {
            SkipPasswordProtectedFiles_cbx.IsChecked = mw.SkipPasswordProtectedFiles;
            return base.ShowDialog();
        }

        private void Skip_btn_Click( object sender, RoutedEventArgs e )
        {
            Res = Result.Skip;
            mw.SkipPasswordProtectedFiles = SkipPasswordProtectedFiles_cbx.IsChecked ?? false;

            DialogResult = true;
            Close();
        }

        private void Sum_btn_Click( object sender, RoutedEventArgs e )
        {
            Res = Result.Close;
            mw.SkipPasswordProtectedFiles = SkipPasswordProtectedFiles_cbx.IsChecked ?? false;

            DialogResult = true;
            Close();
        }

        private void TryAgain_btn_Click( object sender, RoutedEventArgs e )
        {
            Res = Result.TryAgain;
            // The password is read as plain Text from the edit box.
            Password = SrcPwd_edt.Text;
            mw.SkipPasswordProtectedFiles = SkipPasswordProtectedFiles_cbx.IsChecked ?? false;

            DialogResult = true;
            Close();
        }

        private void SrcPwd_edt_TextChanged( object sender, TextChangedEventArgs e )
        {
            // Try again is enabled only while the password box holds at least one character, using
            // the IsNullOrEmpty extension from Utils.
            TryAgain_btn.IsEnabled = !SrcPwd_edt.Text.IsNullOrEmpty();
        }

        #endregion
        #region Variables

        MainWindow mw;

        /// <summary>
        /// Read Res only after ShowDialog returned true. Skip is the default value.
        /// </summary>
        public enum Result
        {
            Skip,
            Close,
            TryAgain
        }

        #endregion
    }
}
