/*
 * Lists duplex support, paper trays and paper sizes for the printer currently chosen in the main
 * window's printer box. On load the name is read and a header is written. A background worker then
 * queries the printer, and the finished text is posted back to the UI thread, where it is appended
 * and the busy indicator is hidden.
 */
using System;
using System.Drawing.Printing;
using System.Windows;
using PrintConductor.Visitors;
using Utils.Localization;
using PrintConductor.Messages;

namespace PrintConductor.Common
{
    /// <summary>
    /// Interaction logic for PrinterInfoDialog.xaml
    /// </summary>
    public partial class PrinterInfoDialog : Window
    {
        private TaskMessage _MainMessage;
        private string _printerName;
        private string _printerInfo;
        private Utils.AbortableBackgroundWorker _worker = new Utils.AbortableBackgroundWorker();

        public PrinterInfoDialog()
        {
            (Application.Current as RequestModelVisitor).CancelUtils(this, Utils.Styles.WindowChrome_Style.WindowKind.WindowFormCloseOnly);
            
            InitializeComponent();
            _MainMessage = Application.Current.MainWindow as TaskMessage;
            
        }

        private void window_Loaded(object sender, RoutedEventArgs e)
        {
            _printerName = _MainMessage.SelectPrinter_cbx.Text;
            Text_txt.Text = _printerName + ":\n\n";
            // The query runs off the UI thread, so the window can render while the printer
            // settings are read.
            _worker.DoWork += CollectPrinterInfo;
            _worker.RunWorkerAsync();
        }

        private void CollectPrinterInfo(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            try
            {
                PrinterSettings printerSettings = new PrinterSettings { PrinterName = this._printerName };
                // This line assigns rather than appends, which resets the text. If an exception is
                // raised before this line, the field is still null and the catch leaves only the
                // exception text.
                _printerInfo = string.Format(T._("\tDuplex:\n{0}\n"), printerSettings.CanDuplex ? "Yes" : "No");
                if (printerSettings.PaperSources.Count == 0) this._printerInfo += T._("No trays available for selected printer\n");
                else
                {
                    this._printerInfo += T._("\tTrays:\n");
                    // Each tray becomes one line with its quoted name and raw kind. For example, a
                    // source named Auto with RawKind 7 gives "Auto" (7).
                    foreach (PaperSource paperSource in printerSettings.PaperSources) this._printerInfo += string.Format("\"{0}\" ({1})\n", paperSource.SourceName, paperSource.RawKind);
                }
                if (printerSettings.PaperSizes.Count == 0) this._printerInfo += T._("No paper sizes available for selected printer\n");
                else
                {
                    this._printerInfo += T._("\tPaper sizes:\n");
                    foreach (PaperSize paperSize in printerSettings.PaperSizes) this._printerInfo += string.Format("\"{0}\" ({1})\n", paperSize.PaperName, paperSize.RawKind);
                }
            }
            catch (Exception ex)
            {
                this._printerInfo = this._printerInfo + ex;
            }
            // Controls belong to the UI thread, so the result is shown through the dispatcher
            // rather than from the worker thread.
            this.Dispatcher.BeginInvoke(new Action(ShowPrinterInfo), System.Windows.Threading.DispatcherPriority.ContextIdle);
        }

        private void ShowPrinterInfo()
        {
            try
            {
                Text_txt.Text += this._printerInfo;
            }
            finally
            {
                // This runs in finally, so the indicator is hidden even if appending the text
                // throws.
                this.BusyIndicator_prg.Visibility = Visibility.Hidden;
            }
        }
    }
}
