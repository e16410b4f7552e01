/*
 * Builds an HTML page-count report and shows it in an embedded web browser inside a modal dialog.
 * ShowModal simulates a print run over the main window's file list. It counts pages per file, with
 * an optional B/W and colour split, then multiplies by copies and adds cover sheets.
 * ShowDetailedReport instead renders results already stored in _totalPages and _errorList, in one
 * of three layouts chosen by the main window's sendPagesReport setting. Both entry points set
 * _mwnd and fill _html before InitializeComponent and ShowDialog; Window_Loaded then feeds _html
 * to the browser, and the PDF button converts the same HTML through the print processor.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using Utils;
using Utils.Localization;
using Utils.Styles;

namespace PrintConductor
{
    public partial class PrintEstimationDialog : Window
    {
        #region Properties

        /// <summary>
        /// When true, GenerateEstimationReport asks the print processor for colour and B/W page
        /// counts and adds the bracketed B/W/Color figures to the header, each file row and the
        /// total. It is only written through si_sep, which has no getter.
        /// </summary>
        internal bool _allPagesForCopy;

        /// <summary>
        /// The main window's print run sets the bracketed B/W and colour counts on or off here.
        /// </summary>
        internal bool si_sep
        {
            set { _allPagesForCopy = value; }
        }

        /// <summary>
        /// Each entry holds a path, its file type and a sheet count, as read by the three
        /// ShowDetailedReport layouts. Null makes each of those layouts return false, so no window
        /// opens.
        /// </summary>
        internal List<Tuple<string, FileType, int>> _totalPages = null;

        /// <summary>
        /// Path and return code of each file that was not processed. The Summary and
        /// SummaryWithoutPages layouts list these under the totals; null or empty skips that
        /// section.
        /// </summary>
        internal List<Tuple<string, ERetcode>> _errorList = null;

        #endregion

        #region Local vars

        /// <summary>
        /// Set at the start of both entry points and used for the file list, print processor and
        /// status. The PDF button reads it too, so an entry point must have run first.
        /// </summary>
        private MainWindow _mwnd;

        /// <summary>
        /// Finished report, built before the window exists; Window_Loaded displays it and the PDF
        /// button saves it.
        /// </summary>
        private string _html;

        #endregion

        #region Constructors

        /// <summary>
        /// Init print estimation report, show it in detailed window mode
        /// </summary>
        public bool ShowModal()
        {
            // Must be set before GenerateEstimationReport, which reads the file list, settings and
            // status through it.
            _mwnd = Application.Current.MainWindow as MainWindow;
            // A failed or cancelled simulation returns false before the window is created, so
            // nothing is shown.
            if (!GenerateEstimationReport(out _html))
            {
                return false;
            }
            // The resizable dialog chrome is applied only on Vista or later, and before
            // InitializeComponent.
            if (Utils.OSVersionInfo.VersionNumber >= Utils.OSVersionInfo.WinVersion.WinVista)
            {
                (Application.Current as App).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.ResizeableDialog);
            }
            InitializeComponent();
            // ShowDialog returns a nullable bool. Only an explicit true, set by the OK button,
            // yields true; Cancel or closing from the title bar gives false.
            bool? dlgreturn = ShowDialog();
            return dlgreturn != null && (bool)dlgreturn;
        }

        /// <summary>
        /// Show detailed report
        /// </summary>
        public void ShowDetailedReport()
        {
            _mwnd = System.Windows.Application.Current.MainWindow as MainWindow;
            bool b = false;
            // Any other setting value leaves b false, and the method returns without showing a
            // window.
            switch (_mwnd.sendPagesReport)
            {
                case MainWindow.LogSummary.Summary:
                    b = GenerateEstimationReport_PrintFiles_Summary(out _html);
                    break;
                case MainWindow.LogSummary.SummaryWithoutPages:
                    b = GenerateEstimationReport_PrintFiles_SummaryWithoutPages(out _html);
                    break;
                case MainWindow.LogSummary.PerFolder:
                    b = GenerateEstimationReport_PrintFiles_PerFolder(out _html);
                    break;
            }
            // A layout that fails or has no _totalPages leaves the dialog unshown.
            if (!b)
            {
                return;
            }
            if (Utils.OSVersionInfo.VersionNumber >= Utils.OSVersionInfo.WinVersion.WinVista)
            {
                (Application.Current as App).SetWindowStyle(this, Utils.Styles.WindowChrome_Style.WindowKind.ResizeableDialog);
            }
            InitializeComponent();

            // These run after InitializeComponent because the controls exist only then. They turn
            // the dialog into a plain viewer with a single Close button; the ShowDialog result is
            // ignored here.
            Title = Utils.Localization.T._("Pages report", "");
            Cancel_btn.Visibility = Visibility.Collapsed;
            Ok_btn.Content = Utils.Localization.T._("Close", "");
            ShowDialog();
        }
        #endregion

        #region Buttons events

        /// <summary>
        /// On form loaded event. Show estimation report.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Any exception from navigation is caught, so the window stays open with whatever
                // the browser shows.
                WebBrowser.NavigateToString(_html);
            }
            catch { }
        }

        /// <summary>
        /// Saves the current report as a PDF. It writes _html to an .html file under a unique
        /// folder in the print processor's temp folder, giving the file the base name the user
        /// chose. It then converts that file into the folder the user chose.
        /// </summary>
        private void QuickSaveToPdf_btn_Click(object sender, RoutedEventArgs e)
        {
            string fnHtml, fnPdf;
            SaveFileDialog sfd = new SaveFileDialog
            {
                Title = T._("Save report to file", ""),
                Filter = T._("Adobe PDF (*.pdf)|*.pdf", "")
            };
            if (sfd.ShowDialog() == true)
            {
                fnHtml = Func.GetUniqueFolder(_mwnd.printProcessor.TempFolderPath, "report", true) + @"\" + Path.GetFileNameWithoutExtension(sfd.FileName) + ".html";
                LongFile.WriteAllText(fnHtml, _html, System.Text.Encoding.UTF8);
                // Forces overwrite so a file already at the chosen path is replaced. The shared
                // setting is put back after this conversion.
                ExistingFileMode existingFileActions = _mwnd.printProcessor.existingFileActions;
                _mwnd.printProcessor.existingFileActions = ExistingFileMode.Overwrite;
                // No extra settings are passed, and the IniFile out value is discarded.
                ERetcode ret = _mwnd.printProcessor.ConvertFile(fnHtml, null, Path.GetDirectoryName(sfd.FileName), FileType.Pdf, out IniFile _, null);
                _mwnd.printProcessor.existingFileActions = existingFileActions;
                // Only rc_Ok counts as success; any other code is shown through its error text.
                if (ret == ERetcode.rc_Ok)
                {
                    fnPdf = Path.GetDirectoryName(sfd.FileName) + @"\" + Path.GetFileNameWithoutExtension(sfd.FileName) + ".pdf";
                    StyledMessageBox.Show("Report sucessfully saved to file " + fnPdf + ".", "Report", StyledMessageBox.ButtonKind.OK, MessageBoxImage.Information);
                }
                else
                {
                    StyledMessageBox.Show("Error. Report could not be converted into PDF:" + Func.GetErrorCodeString(ret), "Error", StyledMessageBox.ButtonKind.OK, MessageBoxImage.Error);
                }
            }
        }

        /// <summary>
        /// Close window on OK button click.
        /// </summary>
        private void OK_btn_Click(object sender, RoutedEventArgs e)
        {
            // A true DialogResult is what makes ShowModal return true.
            DialogResult = true;
            Close();
        }
        #endregion

        #region Reporting

        /// <summary>
        /// Generate HTML-report with print simulation results
        /// </summary>
        private bool GenerateEstimationReport(out string retHtml)
        {
            // Inline style shared by the page-count cell of every file row.
            const string _totalPagesStr = "background: white; border-left: none; border-top: 2px solid #808080; border-bottom: none; border-right: none; width: 80%;";

            retHtml = null;

            // The finally block hides the loading panel and sets the status to Idle on every exit,
            // including a cancel return and a caught exception. A caught exception falls through
            // to return false.
            try
            {
                //Create html report head
                retHtml = @"<!DOCTYPE html><head><meta charset=""UTF-8""><title>Pages report</title></head><body><table style=""border:1;border-collapse: collapse;width:90%;""><tr><td><b>" + T._("File", "") +
                          @"</b></td><td><b>" + T._("Pages", "");
                // Header gets the bracketed B/W/Color caption only when the split is on, matching
                // the row and total cells.
                if (_allPagesForCopy)
                {
                    retHtml = retHtml + @" <i>[" + T._("B/W", "") + @"/" + T._("Color", "") + @"]</i>";
                }
                retHtml = retHtml + @"</b></td></tr>";

                // Per file type: number of files (Item1) and number of sheets (Item2). The report
                // prints only Item1.
                Dictionary<FileType, Tuple<int, int>> TotalPagesByType = new Dictionary<FileType, Tuple<int, int>>();

                int totalPages = 0, pagesBW = 0, pagesColor = 0;
                // Shows the main window's loading panel. DoEvents lets the UI repaint and lets a
                // cancel action change PcStatus, which each loop pass checks.
                _mwnd.PcStatus = MainWindow.GlobalStatus.LoadingFiles;
                _mwnd.LoadFilesPanelVisible = Visibility.Visible;
                DispatcherHelper.DoEvents();

                int i = 1;
                int CopyCount;
                // When more than one file is selected, only the selection is simulated; with zero
                // or one selected, the whole list is.
                foreach (FileEntry fe in _mwnd.FileList.SelectedItems.Count > 1 ? _mwnd.FileList.SelectedItems : _mwnd.FileList.Items)
                {
                    // Cancelling returns false, so ShowModal never shows the dialog; the finally
                    // block still restores the main window.
                    if (_mwnd.PcStatus == MainWindow.GlobalStatus.Cancelling)
                    {
                        return false;
                    }
                    // Pause entries add no row, no sheets and no type count, and they do not
                    // advance i.
                    if (fe.IsPause)
                    //filter control sheet file entries
                    {
                        continue;
                    }
                    // i is incremented after formatting, so the first file processed shows as 1.
                    _mwnd.LoadingFiles_txt.Text = string.Format(T._("Simulating processing file {0} of {1}", ""), i++, _mwnd.FileList.Items.Count);
                    _mwnd.LoadingFile_txt.Text = fe.Fullpath;
                    DispatcherHelper.DoEvents();

                    int pages = 0;
                    int pbw = 0, pcolor = 0;

                    // Per-file separate settings override the global copy count.
                    CopyCount = fe.separateSettings != null ? fe.separateSettings.copies : _mwnd.printProcessor.settings.copyCount;
                    if (_allPagesForCopy)
                    {
                        // The printer counts as B/W only in AsInPrinter mode when its default page
                        // settings report no colour.
                        bool printerIsBW = _mwnd.printProcessor.settings.colorMode == PrinterColorMode.AsInPrinter && !_mwnd.printProcessor.settings.printerSettings.DefaultPageSettings.Color;
                        bool printAsBW = false;
                        // Without per-file settings, a global Grayscale mode or a B/W printer
                        // means B/W. With per-file settings, only per-file Grayscale, or per-file
                        // AsInPrinter on a B/W printer, means B/W.
                        if (fe.separateSettings == null)
                        {
                            if (_mwnd.printProcessor.settings.colorMode == PrinterColorMode.Grayscale || printerIsBW)
                            {
                                printAsBW = true;
                            }
                        }
                        else if (fe.separateSettings.colorMode == PrinterColorMode.Grayscale || fe.separateSettings.colorMode == PrinterColorMode.AsInPrinter && printerIsBW)
                        {
                            printAsBW = true;
                        }

                        // Single-page types get a cached count of 1 up front, so the B/W branch
                        // below uses it without calling the page counter.
                        if (!FilesInfo.CanBeMultipage(fe.docType))
                        {
                            fe.pages = 1;
                        }
                        // For B/W output only the total is needed, and every page goes to pbw. A
                        // cached count above zero is reused; a failed count is cached as 1.
                        if (printAsBW)
                        {
                            if (fe.pages > 0)
                            {
                                pages = fe.pages;
                            }
                            else
                            {
                                if (_mwnd.printProcessor.GetPagesCount(fe.Fullpath, fe.Archive, out pages,
                                                           _mwnd.processOptions,
                                                           _mwnd.printProcessor.srcPwd) == ERetcode.rc_Ok)
                                {
                                    fe.pages = pages;
                                }
                                else
                                {
                                    fe.pages = 1;
                                    pages = 1;
                                }
                            }

                            pbw = fe.pages;
                            pcolor = 0;
                        }
                        else
                        {
                            // For colour-capable output this count runs on every simulation,
                            // without consulting the cached fe.pages. It fills the total, colour
                            // and B/W figures. On failure the file counts as one B/W page.
                            if (_mwnd.printProcessor.GetColorBWPagesCount(fe.Fullpath, fe.Archive,
                                                              out pages, out pcolor, out pbw,
                                                              _mwnd.processOptions,
                                                              _mwnd.printProcessor.srcPwd) == ERetcode.rc_Ok)
                            {
                                fe.pages = pages;
                            }
                            else
                            {
                                fe.pages = 1;
                                pages = 1;
                                pbw = 1;
                                pcolor = 0;
                            }
                        }
                    }
                    else
                    {
                        // Without the split, pbw and pcolor stay 0 and only the total page count
                        // is gathered.
                        if (fe.pages > 0) //get pages count for each file only once (cache)
                        { 
                            pages = fe.pages;
                        }
                        else
                        {
                            // Single-page types are set to 1 without opening the file.
                            if (!FilesInfo.CanBeMultipage(fe.docType))
                            {
                                fe.pages = pages = 1;
                            }
                            else
                            {
                                if (_mwnd.printProcessor.GetPagesCount(fe.Fullpath, fe.Archive, out pages,
                                                           _mwnd.processOptions,
                                                           _mwnd.printProcessor.srcPwd) == ERetcode.rc_Ok)
                                {
                                    fe.pages = pages;
                                }
                                else
                                {
                                    fe.pages = 1;
                                    pages = 1;
                                }
                            }
                        }
                    }

                    // Page counts are per copy until here; the cover sheets are added to all copies'
                    // sheets. Example with 5 pages and 2 copies: CoverSheetCopies 0 gives 5 × 2 + 1 = 11
                    // sheets, a cover for each copy 5 × 2 + 2 = 12.
                    pbw *= CopyCount;
                    // Cover sheets below are added to the B/W figure only, never to colour.
                    pcolor *= CopyCount;
                    pages *= CopyCount;
                    //add cover page counting if needed
                    if (_mwnd.printProcessor.PrintCoverPage)
                    {
                        if (_mwnd.printProcessor.settings.CoverSheetCopies == 0)
                        {
                            pages++; pbw++;
                        }
                        else
                        {
                            pages += CopyCount; pbw += CopyCount;
                        }
                    }
                    // Running totals for the summary rows, after copies and cover sheets.
                    pagesBW += pbw;
                    pagesColor += pcolor;
                    totalPages += pages;

                    // The path is HTML-encoded so characters such as < or & in file names cannot
                    // break the table markup.
                    retHtml = retHtml +
                         @"<tr><td style=""width:80%; white-space: nowrap; overflow: hidden; text-overflow: ellipsis;"">" + System.Net.WebUtility.HtmlEncode(fe.Fullpath) +
                         @"</td><td style=""" + _totalPagesStr + @"""> <b>" + string.Format("{0}", pages) + @"</b>";
                    if (_allPagesForCopy)
                    {
                        retHtml = retHtml + @" <i>[" + string.Format("{0}", pbw) + @"/" + string.Format("{0}", pcolor) + @"]</i>";
                    }
                    retHtml = retHtml + @"</td></tr>";
                    // Adds one file and its sheets, copies included, to that file's type bucket.
                    UpdatePagestatistics(fe.docType, 1, pages, TotalPagesByType);
                }
                // After the loop, one extra HTML entry of 1 file and 1 page is added. The
                // Documents section and Total files therefore show one more HTML document than the
                // file rows above.
                UpdatePagestatistics(FileType.Html, 1, 1, TotalPagesByType);
                // Print simulation summary 
                retHtml = retHtml + @"<tr><td style=""border-top: 2px solid #000000;"">" + T._("Total sheets:", "") +
                          @"</td><td style=""background: white; border-left: none;  border-top: 2px solid #000000; border-bottom: none; border-right: none; width: 80%;""><b>" + string.Format("{0}", totalPages);
                if (_allPagesForCopy)
                {
                    retHtml = retHtml + @" <i>[" + string.Format("{0}", pagesBW) + @"/" + string.Format("{0}", pagesColor) + @"]</i>";
                }
                retHtml = retHtml + @"</b></td></tr><tr><td style=""border-top: 2px solid #000000;"">" + T._("Documents:", "") +
                                    @"</td><td style=""background: white; border-left: none;  border-top: 2px solid #000000; border-bottom: none; border-right: none; width: 80%;"">" + T._("Count", "") + "</td></tr>";
                int totalFiles = 0;
                // One row per file type, in the dictionary's enumeration order, named by the file
                // info description. Total files is the sum of those counts.
                foreach (var kvp in TotalPagesByType)
                {
                    retHtml = retHtml + @"<tr><td>" + _mwnd.printProcessor.fileInfo.GetFileDescrByType(kvp.Key).name +
                        @"</td> <td style=""background: white; border-left: none; border-top: 2px solid #000000; border-bottom: none; border-right: none; width: 80%;"">" +
                        string.Format("{0}", kvp.Value.Item1) + "</td></tr>";
                    totalFiles += kvp.Value.Item1;
                }
                retHtml = retHtml + @"<tr><td style=""border-top: 2px solid #000000;"">" + T._("Total files:", "") +
                          @"</td><td style=""background: white; border-left: none;  border-top: 2px solid #000000; border-bottom: none; border-right: none; width: 80%;""><b>" + string.Format("{0}", totalFiles) +
                          @"</b></td></tr></table></body></html>";
                // The finally block still runs after this return and resets the main window
                // status.
                return true;
            }
            catch
            {
            }
            finally
            {
                _mwnd.LoadFilesPanelVisible = Visibility.Collapsed;
                _mwnd.PcStatus = MainWindow.GlobalStatus.Idle;
            }

            // Reached only when an exception was caught above.
            return false;
        }

        /// <summary>
        /// Generate HTML-report with print simulation results
        /// </summary>
        private bool GenerateEstimationReport_PrintFiles_Summary(out string retHtml)
        {
            // retHtml stays null on every false return.
            retHtml = null;
            if (_totalPages == null)
            {
                return false;
            }
            try
            {
                //Create html report head
                retHtml = @"<!DOCTYPE html><head><meta charset=""UTF-8""><title>Pages report</title></head><body><table style=""border:1;border-collapse: collapse;width:90%;""><tr><td><b>" + T._("File", "") +
                          @"</b></td><td><b>" + T._("Sheets", "") + @"</b></td></tr>";

                Dictionary<FileType, Tuple<int, int>> TotalPagesByType = new Dictionary<FileType, Tuple<int, int>>();

                int totalPages = 0;
                foreach (var item in _totalPages)
                {
                    string fn;
                    // Paths inside the processor's temp folder show only their file name; other
                    // paths are shown in full.
                    if (item.Item1.StartsWith(_mwnd.printProcessor.TempFolderPath))
                    {
                        fn = LongPath.GetFileName(item.Item1);
                    }
                    else
                    {
                        fn = item.Item1;
                    }
                    retHtml = retHtml +
                         @"<tr><td style=""width:80%; white-space: nowrap; overflow: hidden; text-overflow: ellipsis;"">" + System.Net.WebUtility.HtmlEncode(fn) +
                         @"</td><td style=""" + "background: white; border-left: none;  border-top: 2px solid #808080; border-bottom: none; border-right: none; width: 80%;" + @"""> <b>" + string.Format("{0}", item.Item3) + @"</b></td></tr>";

                    //fill statistic
                    UpdatePagestatistics(item.Item2, 1, item.Item3, TotalPagesByType);

                    // Item3 is shown and summed as given, with no copy or cover-sheet arithmetic
                    // here.
                    totalPages += item.Item3;
                }
                // Print simulation summary 
                retHtml = retHtml + @"<tr><td style=""border-top: 2px solid #000000;"">" + T._("Total sheets:", "") +
                          @"</td><td style=""background: white; border-left: none;  border-top: 2px solid #000000; border-bottom: none; border-right: none; width: 80%;""><b>" + string.Format("{0}", totalPages);

                retHtml = retHtml + @"</b></td></tr><tr><td style=""border-top: 2px solid #000000;"">" + T._("Documents:", "") +
                                    @"</td><td style=""background: white; border-left: none;  border-top: 2px solid #000000; border-bottom: none; border-right: none; width: 80%;"">" + T._("Count", "") + "</td></tr>";
                int totalFiles = 0;
                foreach (var kvp in TotalPagesByType)
                {
                    retHtml = retHtml + @"<tr><td>" + _mwnd.printProcessor.fileInfo.GetFileDescrByType(kvp.Key).name +
                        @"</td> <td style=""background: white; border-left: none; border-top: 2px solid #000000; border-bottom: none; border-right: none; width: 80%;"">" +
                        string.Format("{0}", kvp.Value.Item1) + "</td></tr>";
                    totalFiles += kvp.Value.Item1;
                }
                retHtml = retHtml + @"<tr><td style=""border-top: 2px solid #000000;"">" + T._("Total files:", "") +
                          @"</td><td style=""background: white; border-left: none;  border-top: 2px solid #000000; border-bottom: none; border-right: none; width: 80%;""><b>" + string.Format("{0}", totalFiles);
                retHtml = retHtml + @"</b></td></tr>";
                // The errors section follows the totals only when the list has entries, with one
                // row per file and the text for its return code.
                if (!_errorList.IsNullOrEmpty())
                {
                    retHtml = retHtml + @"<tr><td style=""border-top: 4px double #808080;"">" + T._("Files not processed:", "") +
                              @"</td><td style=""background: white; border-left: none;  border-top: 4px double #808080; border-bottom: none; border-right: none; width: 80%;"">" + T._("Cause", "") + "</td></tr>";
                    foreach (var item in _errorList)
                    {
                        // Error paths are encoded like the file rows.
                        retHtml = retHtml + @"<tr><td>" + System.Net.WebUtility.HtmlEncode(item.Item1) +
                            @"</td> <td style=""background: white; border-left: none; border-top: 4px double #808080; border-bottom: none; border-right: none; width: 80%;"">" +
                            Func.GetErrorCodeString(item.Item2) + "</td></tr>";
                    }
                    retHtml = retHtml + @"</td></tr>";
                }
                retHtml = retHtml + @"</table></body></html>";
                return true;
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Takes the same input as the Summary layout but lists only file names, with no sheet
        /// column and no total sheets. Sheet counts are still passed into the type statistics,
        /// though only file counts are printed.
        /// </summary>
        private bool GenerateEstimationReport_PrintFiles_SummaryWithoutPages(out string retHtml)
        {
            retHtml = null;
            if (_totalPages == null)
            {
                return false;
            }
            try
            {
                //Create html report head
                retHtml = @"<!DOCTYPE html><head><meta charset=""UTF-8""><title>Pages report</title></head><body><table style=""border:1;border-collapse: collapse;width:90%;""><tr><td><b>" + T._("File", "") + @"</b></td></tr>";

                Dictionary<FileType, Tuple<int, int>> TotalPagesByType = new Dictionary<FileType, Tuple<int, int>>();

                foreach (var item in _totalPages)
                {
                    string fn;
                    // Temp-folder paths are shortened to the file name, as in the Summary layout.
                    if (item.Item1.StartsWith(_mwnd.printProcessor.TempFolderPath))
                    {
                        fn = LongPath.GetFileName(item.Item1);
                    }
                    else
                    {
                        fn = item.Item1;
                    }
                    retHtml = retHtml +
                         @"<tr><td>" + System.Net.WebUtility.HtmlEncode(fn) + @"</td>";

                    //fill statistic
                    UpdatePagestatistics(item.Item2, 1, item.Item3, TotalPagesByType);
                }
                // Print simulation summary 
                retHtml = retHtml + @"<tr><td style=""border-top: 2px solid #000000;"">" + T._("Documents:", "") +
                                    @"</td><td style=""background: white; border-left: none;  border-top: 2px solid #000000; border-bottom: none; border-right: none; width: 80%;"">" + T._("Count", "") + "</td></tr>";
                int totalFiles = 0;
                foreach (var kvp in TotalPagesByType)
                {
                    retHtml = retHtml + @"<tr><td>" + _mwnd.printProcessor.fileInfo.GetFileDescrByType(kvp.Key).name +
                        @"</td> <td style=""background: white; border-left: none; border-top: 2px solid #000000; border-bottom: none; border-right: none; width: 80%;"">" +
                        string.Format("{0}", kvp.Value.Item1) + "</td></tr>";
                    totalFiles += kvp.Value.Item1;
                }
                retHtml = retHtml + @"<tr><td style=""border-top: 2px solid #000000;"">" + T._("Total files:", "") +
                          @"</td><td style=""background: white; border-left: none;  border-top: 2px solid #000000; border-bottom: none; border-right: none; width: 80%;""><b>" + string.Format("{0}", totalFiles);
                retHtml = retHtml + @"</b></td></tr>";
                // Skipped when the error list is null or empty.
                if (!_errorList.IsNullOrEmpty())
                {
                    retHtml = retHtml + @"<tr><td style=""border-top: 4px double #808080;"">" + T._("Files not processed:", "") +
                              @"</td><td style=""background: white; border-left: none;  border-top: 4px double #808080; border-bottom: none; border-right: none; width: 80%;"">" + T._("Cause", "") + "</td></tr>";
                    foreach (var item in _errorList)
                    {
                        retHtml = retHtml + @"<tr><td>" + System.Net.WebUtility.HtmlEncode(item.Item1) +
                            @"</td> <td style=""background: white; border-left: none; border-top: 4px double #808080; border-bottom: none; border-right: none; width: 80%;"">" +
                            Func.GetErrorCodeString(item.Item2) + "</td></tr>";
                    }
                    retHtml = retHtml + @"</td></tr>";
                }
                retHtml = retHtml + @"</table></body></html>";
                return true;
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// Generate HTML-report for pages (list all files per folder)
        /// </summary>
        private bool GenerateEstimationReport_PrintFiles_PerFolder(out string retHtml)
        {
            retHtml = null;
            if (_totalPages == null)
            {
                return false;
            }

            try
            {
                retHtml = @"<!DOCTYPE html><head><meta charset=""UTF-8""><title>Pages report</title></head><body><h2>Processed files:</h2>";

                Dictionary<string, List<string>> PagesPerFolder = new Dictionary<string, List<string>>();
                foreach (var item in _totalPages)
                {
                    // The dictionary key is the directory path exactly as LongPath returns it, so
                    // two spellings of one folder give two groups.
                    string path = LongPath.GetDirectoryName(item.Item1);

                    if (!PagesPerFolder.ContainsKey(path))
                    {
                        PagesPerFolder[path] = new List<string>();
                    }
                    PagesPerFolder[path].Add(LongPath.GetFileName(item.Item1));
                }

                // Folders are sorted by key with the default string comparer. Files inside a
                // folder keep their order from _totalPages.
                foreach (var kvp in PagesPerFolder.ToList().OrderBy(x => x.Key))
                {
                    retHtml = retHtml + "<b>" + System.Net.WebUtility.HtmlEncode(kvp.Key) + ":</b><br>";
                    foreach (var item in kvp.Value)
                    {
                        retHtml = retHtml + System.Net.WebUtility.HtmlEncode(item) + "<br>";
                    }
                    retHtml = retHtml + "<br>";
                }
                retHtml = retHtml + "</table></body></html>";
                return true;
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Adds fCount files and pCount sheets to the bucket for fType and creates the bucket on
        /// first use. A new Tuple is stored because tuples are read-only. Example: an existing (2,
        /// 7) plus fCount 1 and pCount 3 becomes (3, 10).
        /// </summary>
        private void UpdatePagestatistics(FileType fType, int fCount, int pCount, Dictionary<FileType, Tuple<int, int>> TotalPagesByType)
        {
            if (TotalPagesByType.ContainsKey(fType))
            {
                fCount += TotalPagesByType[fType].Item1;
                pCount += TotalPagesByType[fType].Item2;
            }
            TotalPagesByType[fType] = new Tuple<int, int>(fCount, pCount);
        }
        #endregion
    }
}
