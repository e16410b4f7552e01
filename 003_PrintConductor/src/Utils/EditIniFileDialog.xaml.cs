using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using FindReplace;

namespace Utils
{
    /// <summary>
    /// Interaction logic for EditIniFileDialog.xaml
    /// </summary>
    public partial class EditIniFileDialog : Window
    {
        string _filename = null;
        public FindReplaceMgr frman = new FindReplaceMgr();
        bool _modalOkClicked = false;

        public bool ModalOk { get { return _modalOkClicked; } set { _modalOkClicked = value; } }

        public EditIniFileDialog(string filepath)
        {
            _filename = filepath;
            // Runs before InitializeComponent, so the font applies when the controls are built.
            if (this == Application.Current.MainWindow)
            {
                this.FontSize = 12;
                FontFamily = new System.Windows.Media.FontFamily("Tahoma");
            }
            InitializeComponent();

            // Prepare the FindReplaceManager with this window as owner
            // and the richTextBox as the editor to search in.
            frman.ShowSearchIn = false;
            frman.OwnerWindow = this;
            frman.CurrentEditor = new FindReplace.RichTextBoxAdapter(Text_edt);
            this.CommandBindings.Add(new CommandBinding(ApplicationCommands.Find, CommandBinding_Executed));
            this.CommandBindings.Add(frman.ReplaceBinding);
            this.CommandBindings.Add(frman.FindNextBinding);
        }

        #region Handlers

        void CommandBinding_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            // Position it before showing, so it opens already docked.
            SyncWindowPosition();
            frman.ShowAsFind();
        }



        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            string word = "";
            try
            {
                // A missing file opens an empty editor. Any other read failure is reported and the
                // window closes, so OK cannot write an empty file over it.
                word = File.ReadAllText(_filename);
            }
            catch (FileNotFoundException) { }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, this.Title, MessageBoxButton.OK, MessageBoxImage.Error);
                this.Close();
                return;
            }
            Text_edt.AppendText(word);
        }

        private void Window_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            SyncWindowPosition();
        }

        private void Window_LocationChanged(object sender, EventArgs e)
        {
            SyncWindowPosition();
        }

        // Keep the Find/Replace window attached to this window.
        private void SyncWindowPosition()
        {
            // Width is the outer width, so the find window's left edge meets this window's right
            // edge.
            frman.WindowLeft = this.Left + this.Width;
            frman.WindowTop = this.Top;
        }
        private void Ok_btn_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Each paragraph in the document's text ends with a line break, so the saved file
                // gains a trailing newline.
                string message = new TextRange(Text_edt.Document.ContentStart, Text_edt.Document.ContentEnd).Text;
                // A failed write is reported, and the dialog stays open so the edits are kept.
                File.WriteAllText(_filename, message, System.Text.UTF8Encoding.UTF8);
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, this.Title, MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            // DialogResult can only be set on a window shown with ShowDialog, so it is skipped
            // when this dialog is the application's main window. ModalOk reports OK in both cases.
            if (this != Application.Current.MainWindow)
            {
                this.DialogResult = true;
            }
            _modalOkClicked = true;
            this.Close();
        }

        private void Cancel_btn_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
        #endregion
    }
}
