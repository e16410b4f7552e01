/*
 * Dialog listing the duplex support, paper trays and paper sizes of the printer selected in the
 * main window. The name is read on the UI thread at load, the slow PrinterSettings queries run on
 * a background worker that builds one text block, and the result is posted back to the UI thread,
 * where it is appended and the busy indicator hidden.
 */
using System;
using System.Windows;
using System.Windows.Threading;
using System.ComponentModel;
using System.Drawing.Printing;
using Utils;
using Utils.Localization;
using Utils.Styles;
using PrintConductor.Records;
using PrintConductor.Structs;
using PrintConductor.Schemes;

namespace PrintConductor.Records
{
    public partial class ImporterStatusRecord
    {
        private PrintConductor.Structs.Advisor _mainWindow;
        private string _printerName;
        private string _printerInfo;

        private AbortableBackgroundWorker _worker = new AbortableBackgroundWorker();

        public ImporterStatusRecord()
        {
            ((IssuerStatusSchema) Application.Current).ManageValue(this, WindowChrome_Style.WindowKind.Dialog);
            InitializeComponent();

            _mainWindow = Application.Current.MainWindow as PrintConductor.Structs.Advisor;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Read here rather than in the worker, since the combo box belongs to the UI thread.
            _printerName = _mainWindow.SelectPrinter_cbx.Text;
            Text_txt.Text = _printerName + ":\n\n";

            _worker.DoWork += Worker_DoWork;
            _worker.RunWorkerAsync();
        }

        private void Worker_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                PrinterSettings settings = new PrinterSettings {
                    PrinterName = _printerName
                };

                _printerInfo = string.Format(T._("\tDuplex:\n{0}\n"), settings.CanDuplex ? "Yes" : "No");

                if (settings.PaperSources.Count == 0)
                    _printerInfo += T._("No trays available for selected printer\n");
                else
                {
                    _printerInfo += T._("\tTrays:\n");

                    // Each tray and each size becomes one line in the form "name" (raw kind).
                    foreach (PaperSource source in settings.PaperSources)
                        _printerInfo += string.Format("\"{0}\" ({1})\n", source.SourceName, source.RawKind);
                }

                if (settings.PaperSizes.Count == 0)
                    _printerInfo += T._("No paper sizes available for selected printer\n");
                else
                {
                    _printerInfo += T._("\tPaper sizes:\n");

                    foreach (PaperSize size in settings.PaperSizes)
                        _printerInfo += string.Format("\"{0}\" ({1})\n", size.PaperName, size.RawKind);
                }
            }
            catch (Exception ex)
            {
                // Any failure appends the exception text to whatever lines were already gathered,
                // so partial results still show.
                _printerInfo += ex;
            }

            // Controls may only be touched on their own thread, so the update is queued on the
            // dispatcher at ContextIdle instead of run here.
            Dispatcher.BeginInvoke(new Action(OnPrinterInfoReady), DispatcherPriority.ContextIdle);
        }

        private void ShowPrinterInfo()
        {
            try
            {
                Text_txt.Text += _printerInfo;
            }
            finally
            {
                // In finally so the indicator is hidden even if appending the text throws.
                BusyIndicator_prg.Visibility = Visibility.Hidden;
            }
        }

        private void OnPrinterInfoReady()
        {
            ShowPrinterInfo();
        }
    }
}
