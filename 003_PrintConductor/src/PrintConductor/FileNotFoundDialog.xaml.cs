/*
 * Asks what to do about a file that is missing: skip it, take the Close result, or pick another
 * path. Filepath is set by the caller before showing the dialog and is shown in the message on
 * load. Each button sets Res, copies the checkbox into the main window's SkipMissingFiles and
 * closes with DialogResult true. ShowDialog first loads that checkbox from the same setting, so
 * the choice persists between uses of the dialog.
 */
using System.Windows;
using System.Windows.Controls;
using System.IO;
using Utils;
using Utils.Localization;

namespace PrintConductor
{
    public partial class FileNotFoundDialog : Window
    {
        #region Properties

        /// <summary>
        /// After the TryAnotherFilepath result, this holds the file the user picked instead of the
        /// missing one.
        /// </summary>
        public string Filepath
        {
            get;
            set;
        }

        /// <summary>
        /// Meaningful only when ShowDialog returned true. If the window is closed from the title
        /// bar, Res keeps its default, Skip, the enum's first value.
        /// </summary>
        public Result Res
        {
            get;
            private set;
        }

        #endregion
        #region Construction

        public FileNotFoundDialog()
        {
            ( Application.Current as App ).SetWindowStyle( this, Utils.Styles.WindowChrome_Style.WindowKind.Dialog );

            InitializeComponent();
            mw = Application.Current.MainWindow as MainWindow;
        }

        #endregion
        #region Handler events

        private void FileNotFoundDialog_Loaded( object sender, RoutedEventArgs e )
        {
            Text_txt.Text = string.Format( T._( "#[RU]Не найден файл {0}!" ), Filepath );
        }

        /// <summary>
        /// Hides Window.ShowDialog, so the checkbox is loaded only when called through a
        /// FileNotFoundDialog reference.
        /// </summary>
        public new bool? ShowDialog()
        {
            SkipMissingFiles_cbx.IsChecked = mw.SkipMissingFiles;
            return base.ShowDialog();
        }

        private void Skip_btn_Click( object sender, RoutedEventArgs e )
        {
            Res = Result.Skip;
            mw.SkipMissingFiles = SkipMissingFiles_cbx.IsChecked ?? false;

            DialogResult = true;
            Close();
        }

        private void Sum_btn_Click( object sender, RoutedEventArgs e )
        {
            Res = Result.Close;
            mw.SkipMissingFiles = SkipMissingFiles_cbx.IsChecked ?? false;

            DialogResult = true;
            Close();
        }

        private void FindFile_btn_Click( object sender, RoutedEventArgs e )
        {
            Microsoft.Win32.OpenFileDialog dlg = new Microsoft.Win32.OpenFileDialog();
            dlg.Title = T._( "#[RU]Выбор файла" );
            // The picker opens in the missing file's folder.
            dlg.InitialDirectory = Path.GetDirectoryName( Filepath );

            // Cancelling the picker leaves this dialog open with Res and Filepath unchanged.
            if( dlg.ShowDialog() == false ) return;

            Res = Result.TryAnotherFilepath;
            Filepath = dlg.FileName;
            mw.SkipMissingFiles = SkipMissingFiles_cbx.IsChecked ?? false;

            DialogResult = true;
            Close();
        }

        #endregion
        #region Variables

        MainWindow mw;

        public enum Result
        {
            Skip,
            Close,
            TryAnotherFilepath
        }

        #endregion
    }
}
