/*
 * Edits a text file in a window: the file's text is loaded into a rich text box, and OK writes the
 * box's plain text back as UTF-8 and closes. The constructor connects a search model to the editor
 * and routes Find through it, and resize and other window events place that model's window at this
 * window's right edge. A success flag is set only after a good save, so callers can read it
 * through RunSingleton whether the window was shown modally or not.
 */
using System;
using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Input;
using PrintConductor.Messages;

namespace PrintConductor.Common
{
    public partial class CodeModel : Window
    {
        /// <summary>
        /// Search model tied to the editor box; its command bindings are added in the constructor,
        /// and GetSingleton sets where its window appears.
        /// </summary>
        public ValModel _InvocationModel = new ValModel();
        #region singleton
        [System.Runtime.CompilerServices.SpecialName]
        public bool RunSingleton()
        {
            return _modalOk;
        }
        [System.Runtime.CompilerServices.SpecialName]
        public void ViewSingleton(bool value)
        {
            _modalOk = value;
        }
        #endregion
        string _filename;
        public CodeModel(string filename)
        {
            _filename = filename;
            if (this == Application.Current.MainWindow)
            {
                FontSize = 12;
                FontFamily = new System.Windows.Media.FontFamily("Segoe UI");
            }
            InitializeComponent();
            _InvocationModel.ShowSearchIn = false;
            _InvocationModel.OwnerWindow = this;
            _InvocationModel.CurrentEditor = new ModelContainerMessage(Text_edt);
            this.CommandBindings.Add(new CommandBinding(ApplicationCommands.Find, new ExecutedRoutedEventHandler(MoveSingleton)));
            CommandBindings.Add(_InvocationModel.CallUtils());
            CommandBindings.Add(_InvocationModel.PublishUtils());

        }

        void ReflectSingleton(object sender, RoutedEventArgs e)
        {
            string buffer = "";
            try
            {
                // A missing file opens an empty editor. Any other read failure is reported and the
                // window closes, so OK cannot write an empty file over it.
                buffer = File.ReadAllText(_filename);
            }
            catch (FileNotFoundException)
            {

            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message);
                Close();
                return;
            }
            Text_edt.AppendText(buffer);
        }

        void MapSingleton(object sender, SizeChangedEventArgs e)
        {
            GetSingleton();
        }

        private void LogoutSingleton(object sender, EventArgs e)
        {
            GetSingleton();
        }
        /// <summary>
        /// Places the search window at this window's right edge and top; for example, Left 100 and
        /// Width 600 give WindowLeft 700.
        /// </summary>
        void GetSingleton()
        {
            // set position of of the window
            _InvocationModel.WindowLeft = Left + this.Width;
            _InvocationModel.WindowTop = Top;

        }

        bool _modalOk;
        void ConnectSingleton(object sender, RoutedEventArgs e)
        {
            try
            {
                // A TextRange over the whole document yields plain text only, so any formatting in
                // the box is not saved.
                string val = new TextRange(Text_edt.Document.ContentStart, Text_edt.Document.ContentEnd).Text;
                // A failed write is reported and the dialog stays open.
                File.WriteAllText(_filename,val, Encoding.UTF8);
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message);
                return;
            }
            // Setting DialogResult throws on a window that was not opened with ShowDialog, so it
            // is skipped when this is the main window.
            if (this != Application.Current.MainWindow)
            {
                DialogResult = true;
            }
            ViewSingleton(true);
            Close();
        }

        void ExcludeSingleton(object sender, RoutedEventArgs e)
        {
            Close();
        }
        /// <summary>
        /// Handles Find: the search window is positioned first, so it opens beside this window.
        /// </summary>
        private void MoveSingleton(object sender, ExecutedRoutedEventArgs e)
        {
             GetSingleton();
                _InvocationModel.ExcludeUtils();
        }
    }
}
