/*
 * Part of the main window: it estimates what a print run will produce and manages the file list,
 * the history log, interface language, update checks and activation. StartThread walks the files
 * to print and tallies pages, black-and-white and colour counts, and cover pages, then builds two
 * reports: HTML and semicolon-separated text. ReadThread counts documents per type for those
 * reports. The smaller helpers update item status, remove entries and delete their temporary
 * files, log messages to the history pane, decide when an update check is due, and import file
 * lists, converting spreadsheet-style lists to an ini file first.
 */
using Microsoft.Win32;
using PrintConductor.Common;
using PrintConductor.Consumers;
using PrintConductor.Controls;
using PrintConductor.Dictionaries;
using PrintConductor.Visitors;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Shapes;
using Utils;
using Utils.Controls;
using Utils.Hotkeys;
using Utils.Localization;
using Win_ = Utils.Win32;

namespace PrintConductor.Messages
{
    public partial class TaskMessage : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Builds the pre-print estimate. On success init gets the HTML report and counter the
        /// semicolon-separated text, and it returns true. It returns false if the user stops, if a
        /// needed cover page cannot be prepared, or if anything throws; both outputs then stay
        /// null. stripfield turns on the black-and-white and colour breakdown.
        /// </summary>
        internal bool StartThread(out string init, out string counter, bool stripfield)
        {
            MappingWatcher report = default(MappingWatcher);
            // The report is passed by ref to the validation calls and to RevertComparator for each
            // entry, and the flag copied here controls the breakdown columns for the whole run.
            report._ResolverWatcher = stripfield;

            init = null;
            counter = null;

            Dictionary<string, InitializerContainer> docExtsList;
            int totalDocs, totalEstimatedPages;
            int cliTotal, cliSum;

            Dictionary<CoverPageType, Context> coverPagesData;

            Dictionary<string, TagMessage> pageSizeToPageCount;

            AccountContainer lastReadedFileInfo;
            int cliPagesPerFile, cliColorPagesPerFile, cliBWPagesPerFile;

            Context ctx;

            try
            {
                ValidateModel(ref report);
                TestModel(ref report);

                docExtsList = new Dictionary<string, InitializerContainer>();

                totalDocs = 0;
                totalEstimatedPages = 0;

                cliTotal = 0;
                cliSum = 0;

                // Shows the loading panel. DoEvents below lets it paint before the long loop
                // blocks the UI thread.
                PrintWatcher(StructModelVisitor.Loading);
                LoadFilesPanelVisible = Visibility.Visible;

                AccountContainer.ExcludeException();

                Func.DoEvents();

                coverPagesData = new Dictionary<CoverPageType, Context>();

                pageSizeToPageCount = new Dictionary<string, TagMessage>();

                // Each enabled cover page is prepared once, before the loop, and reused for every
                // file. Any failure aborts the estimate, and the finally block still restores the
                // UI. Each else pairs with the inner if, so the context is stored only on success.
                if (m_Object.PrintFolderCoverPage)
                    if (RunThread(CoverPageType.FolderCoverPage, report._ResolverWatcher, out ctx) != RC.OK)
                        return false;
                    else
                        coverPagesData[CoverPageType.FolderCoverPage] = ctx;

                if (m_Object.PrintCoverPage)
                    if (RunThread(CoverPageType.FileCoverPage, report._ResolverWatcher, out ctx) != RC.OK)
                        return false;
                    else
                        coverPagesData[CoverPageType.FileCoverPage] = ctx;

                if (m_Object.PrintEndCoverPage)
                    if (RunThread(CoverPageType.EndOfFileCoverPage, report._ResolverWatcher, out ctx) != RC.OK)
                        return false;
                    else
                        coverPagesData[CoverPageType.EndOfFileCoverPage] = ctx;

                lastReadedFileInfo = null;

                int iterator = 1;

                // With more than one row selected, only the selection is estimated; otherwise
                // every item in the list is.
                foreach (AccountContainer fileInfo in FileList_view.SelectedItems.Count > 1 ? FileList_view.SelectedItems : FileList_view.Items)
                {
                    // The stop state is checked before each file so the user can abort a long
                    // scan.
                    if (ForgotWatcher() == StructModelVisitor.Stopping)
                        return false;

                    // Files rejected by RateException get no page counts, no document-type entry
                    // and do not advance the progress counter.
                    if (fileInfo.RateException() == false)
                        continue;

                    LoadingFiles_txt.Text = string.Format(T._("Get file info... ({0} of {1})"), iterator++, FileList_view.Items.Count);
                    LoadingFile_txt.Text = fileInfo.ConcatAlgo();
                    Func.DoEvents();

                    // Cover page for folder
                    if (m_Facade.indexerComparator && m_Object.PrintFolderCoverPage &&
                        (lastReadedFileInfo == null ||
                        !fileInfo.Path.Equals(lastReadedFileInfo.Path, StringComparison.InvariantCultureIgnoreCase)))
                    {
                        // A folder cover page is added when a file's Path differs, ignoring case,
                        // from the previous file's. Consecutive files in one folder share a single
                        // cover, but a folder that comes back after another one gets a new cover.
                        // Its counts are never multiplied by copies, and "NAME" in the template
                        // file name is replaced with CalcThread's result.
                        var coverPageData = coverPagesData[CoverPageType.FolderCoverPage];
                        var coverPageFname = coverPageData.state.Replace("NAME", CalcThread(fileInfo.ConcatAlgo()));
                        RevertComparator(coverPageFname, coverPageData.record, coverPageData._Helper, coverPageData.m_Instance, ref report);
                        ReadThread(coverPageData._Role, coverPageFname, coverPageData.record, docExtsList);
                        totalEstimatedPages += coverPageData.record;
                        cliSum += coverPageData._Helper;
                        cliTotal += coverPageData.m_Instance;
                    }
                    lastReadedFileInfo = fileInfo;

                    // Cover page for file
                    int sheetsCount = fileInfo.writerContainer?.reponseContainer ?? m_Object.ps.copies;

                    // sheetsCount is the file's own copy count when it has per-file settings, and
                    // the global copies otherwise. In SEPARATE_FOR_EACH_COPY mode the file cover's
                    // counts are added once. In any other mode they are multiplied, so a 1-page
                    // cover with 3 copies adds 3 pages. The cover is still counted as one
                    // document.
                    if (m_Facade.indexerComparator && m_Object.PrintCoverPage)
                    {
                        var coverPageCtx = coverPagesData[CoverPageType.FileCoverPage];
                        var coverPageFnameCtx = coverPageCtx.state.Replace("NAME", LongPath.GetFileNameWithoutExtension(fileInfo.ConcatAlgo()));
                        RevertComparator(coverPageFnameCtx, coverPageCtx.record, coverPageCtx._Helper, coverPageCtx.m_Instance, ref report);
                        ReadThread(coverPageCtx._Role, coverPageFnameCtx, coverPageCtx.record, docExtsList);

                        if (m_Object.ps.coverPageMode == CoverPageMode.CoverPageMode_SEPARATE_FOR_EACH_COPY)
                        {
                            totalEstimatedPages += coverPageCtx.record;
                            cliSum += coverPageCtx._Helper;
                            cliTotal += coverPageCtx.m_Instance;
                        }
                        else
                        {
                            totalEstimatedPages += coverPageCtx.record * sheetsCount;
                            cliSum += coverPageCtx._Helper * sheetsCount;
                            cliTotal += coverPageCtx.m_Instance * sheetsCount;
                        }
                    }

                    // Per-file counters start at zero for each file. They are filled below and
                    // scaled by copies afterwards.
                    cliPagesPerFile = cliColorPagesPerFile = cliBWPagesPerFile = 0;

                    // Breakdown mode. When readcolor is set, every page counts as colour.
                    // Otherwise the document itself is analysed to split its pages into
                    // black-and-white and colour.
                    if (report._ResolverWatcher)
                    {
                        // A colour mode of -1 follows the printer's default; here colour is
                        // assumed for the count when that default reports colour, and a file
                        // whose own mode is -1 follows the same rule.
                        bool is_ptw_color = (int)m_Object.ps.colorMode == -1 && m_Object.ps.selectedPrinterSettings.DefaultPageSettings.Color == true;
                        // readcolor follows the file's own colour mode when it has per-file
                        // settings, and the global mode otherwise. A mode of -1 counts as colour
                        // only when the printer default reports colour.
                        bool readcolor = false;

                        if (fileInfo.writerContainer == null)
                        {
                            if (m_Object.ps.colorMode == PrinterColorMode.COLORMODE_COLOR || is_ptw_color)
                                readcolor = true;
                        }
                        else
                        {
                            if (fileInfo.writerContainer._DecoratorContainer == PrinterColorMode.COLORMODE_COLOR ||
                                (int)fileInfo.writerContainer._DecoratorContainer == -1 && is_ptw_color)
                                readcolor = true;
                        }

                        // Formats that cannot hold several pages are fixed at one page before any
                        // counting.
                        if (fileInfo.consumerContainer.CanBeMultipage() == false)
                            fileInfo.methodContainer = 1;

                        if (readcolor)
                        {
                            // methodContainer caches the page count on the item. A positive value
                            // is reused, so later estimates skip the file scan. A failed count
                            // falls back to one page.
                            if (fileInfo.methodContainer > 0)
                                cliPagesPerFile = fileInfo.methodContainer;
                            else if (m_Object.GetPagesCount(fileInfo.ConcatAlgo(), fileInfo.Archive, out cliPagesPerFile, m_Facade._DatabaseComparator, m_Facade.m_ClientComparator, m_Object.srcPwd) == RC.OK)
                                fileInfo.methodContainer = cliPagesPerFile;
                            else
                            {
                                fileInfo.methodContainer = 1;
                                cliPagesPerFile = 1;
                            }

                            // All pages of a colour-mode file go to the colour counter, and none
                            // to black-and-white.
                            cliColorPagesPerFile = fileInfo.methodContainer;
                            cliBWPagesPerFile = 0;
                        }
                        else if (m_Object.GetColorBWPagesCount(fileInfo.ConcatAlgo(), fileInfo.Archive, out cliPagesPerFile, out cliBWPagesPerFile, out cliColorPagesPerFile, m_Facade._DatabaseComparator, m_Object.srcPwd) == RC.OK)
                        {
                            // Unlike the colour branch, this path always re-analyses the file and
                            // overwrites the cached count with the total it returns.
                            fileInfo.methodContainer = cliPagesPerFile;
                        }
                        else
                        {
                            // If the analysis fails, the file is treated as a single
                            // black-and-white page.
                            fileInfo.methodContainer = 1;
                            cliPagesPerFile = 1;
                            cliBWPagesPerFile = 1;
                            cliColorPagesPerFile = 0;
                        }
                    }
                    else
                    {

                        // Without the breakdown, only the total matters. The cache check comes
                        // first, then the single-page rule, then counting, and a failed count
                        // falls back to one page.
                        if (fileInfo.methodContainer > 0)
                            cliPagesPerFile = fileInfo.methodContainer;
                        else if (!fileInfo.consumerContainer.CanBeMultipage())
                        {
                            fileInfo.methodContainer = 1;
                            cliPagesPerFile = 1;
                        }
                        else if (m_Object.GetPagesCount(fileInfo.ConcatAlgo(), fileInfo.Archive, out cliPagesPerFile, m_Facade._DatabaseComparator, m_Facade.m_ClientComparator, m_Object.srcPwd) == RC.OK)
                            fileInfo.methodContainer = cliPagesPerFile;
                        else
                        {
                            fileInfo.methodContainer = 1;
                            cliPagesPerFile = 1;
                        }
                    }

                    _Dispatcher.m_RoleComparator.m_AccountComparator = false;
                    List<Tuple<int, decimal, decimal>> pageSizes;
                    Measurement.Unit units;
                    // Page-size statistics are gathered only when the size list and the per-page
                    // colour list have the same length, so each size can be paired with the colour
                    // flag at the same index.
                    if (_Dispatcher.m_RoleComparator.m_AccountComparator &&
                        m_Object.GetPageSizes(fileInfo.ConcatAlgo(), fileInfo.Archive, "all", m_Facade._DatabaseComparator, m_Object.srcPwd, out pageSizes, out units) == RC.OK)
                    {
                        List<Tuple<int, bool>> colors;
                        if (m_Object.GetColorInfoPageList(fileInfo.ConcatAlgo(), fileInfo.Archive, "all", m_Object.srcPwd, out colors) == RC.OK)
                        {
                            if (pageSizes.Count == colors.Count)
                            {
                                int i = 0;
                                foreach (var size in pageSizes)
                                {
                                    // Widths and heights are rounded to two decimals, so 210.004
                                    // and 209.998 both become 210.00. Pages that share a Key share
                                    // one counter. These tallies are per page and are not
                                    // multiplied by copies.
                                    var ptp = new TagMessage()
                                    {
                                        m_PoolContainer = Math.Round(size.Item2, 2),
                                        paramContainer = Math.Round(size.Item3, 2),
                                        m_MessageContainer = units,
                                        repositoryContainer = colors[i].Item2,
                                        templateContainer = 1,
                                    };
                                    if (pageSizeToPageCount.ContainsKey(ptp.Key))
                                        pageSizeToPageCount[ptp.Key].templateContainer++;
                                    else
                                        pageSizeToPageCount[ptp.Key] = ptp;
                                    i++;
                                }
                            }
                        }
                    }

                    // Scales the file's counts by copies. For example, a 5-page file with 2
                    // black-and-white and 3 colour pages at 2 copies adds 10 to the total, 4 to
                    // cliSum (black-and-white) and 6 to cliTotal (colour).
                    cliPagesPerFile *= sheetsCount;
                    totalEstimatedPages += cliPagesPerFile;

                    cliBWPagesPerFile *= sheetsCount;
                    cliSum += cliBWPagesPerFile;

                    cliColorPagesPerFile *= sheetsCount;
                    cliTotal += cliColorPagesPerFile;

                    // The scaled counts go to RevertComparator with the report. ReadThread then
                    // adds exactly one document of this file's type, whatever its page count.
                    RevertComparator(fileInfo.ConcatAlgo(), cliPagesPerFile, cliBWPagesPerFile, cliColorPagesPerFile, ref report);
                    ReadThread(fileInfo.consumerContainer, fileInfo.ConcatAlgo(), cliPagesPerFile, docExtsList);

                    // Cover page end of file
                    if (m_Facade.indexerComparator && m_Object.PrintEndCoverPage)
                    {
                        // The end-of-file cover page follows the same rules as the file cover
                        // page, including the copy multiplication outside SEPARATE_FOR_EACH_COPY
                        // mode.
                        var coverPagEndCtx = coverPagesData[CoverPageType.EndOfFileCoverPage];
                        var coverPagEndFnameCtx = coverPagEndCtx.state.Replace("NAME", LongPath.GetFileNameWithoutExtension(fileInfo.ConcatAlgo()));
                        RevertComparator(coverPagEndFnameCtx, coverPagEndCtx.record, coverPagEndCtx._Helper, coverPagEndCtx.m_Instance, ref report);
                        ReadThread(coverPagEndCtx._Role, coverPagEndFnameCtx, coverPagEndCtx.record, docExtsList);

                        if (m_Object.ps.coverPageMode == CoverPageMode.CoverPageMode_SEPARATE_FOR_EACH_COPY)
                        {
                            totalEstimatedPages += coverPagEndCtx.record;
                            cliSum += coverPagEndCtx._Helper;
                            cliTotal += coverPagEndCtx.m_Instance;
                        }
                        else
                        {
                            totalEstimatedPages += coverPagEndCtx.record * sheetsCount;
                            cliSum += coverPagEndCtx._Helper * sheetsCount;
                            cliTotal += coverPagEndCtx.m_Instance * sheetsCount;
                        }
                    }
                }

                // The totals row carries two extra cells in breakdown mode, black-and-white first
                // and colour second, matching the per-file order.
                report.policyWatcher += ("<tr>\n" +
                    "   <td><strong>" + T._("Total estimated pages to print") + "</strong></td>\n" +
                    string.Format("   <td><strong>{0}</strong></td>\n", totalEstimatedPages));

                if (report._ResolverWatcher)
                {
                    report.policyWatcher += (string.Format("   <td><strong>{0}</strong></td>\n", cliSum) +
                        string.Format("   <td><strong>{0}</strong></td>\n", cliTotal));
                }

                report.policyWatcher += ("   </tr>\n" +
                    "  </tbody>\n" +
                    "</table>\n" +
                    "<p>&nbsp;</p>\n");

                // The page-size table lists each distinct size and colour combination, in the
                // order set by the PatchList comparison.
                if (_Dispatcher.m_RoleComparator.m_AccountComparator)
                {
                    report.policyWatcher += ("<table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\n" +
                        "    <tbody>\n" +
                        "        <tr>\n" +
                        "            <td><strong>" + T._("Page size and color") + "</strong></td>\n" +
                        "            <td width=\"200\"><strong>" + T._("Total pages") + "</strong></td>\n" +
                        "        </tr>\n");
                    var pageSizesAndPageCount = pageSizeToPageCount.Values.ToList<TagMessage>();
                    pageSizesAndPageCount.Sort(new Comparison<TagMessage>(TaskMessage.AlgoContainerMessage._CreatorWatcher.PatchList));
                    foreach (var psp in pageSizesAndPageCount)
                        report.policyWatcher += ("<tr>\n" +
                            "<td>" + psp.Name() + "</td>\n" +
                            string.Format("<td>{0}</td>\n" +
                            "</tr>\n", psp.templateContainer));
                    report.policyWatcher += ("</tbody>\n" +
                        "</table>\n" +
                        "<p>&nbsp;</p>\n");
                }

                // The document-type table sums itemContainer across types for the final total.
                // Cover pages appear under their own type, counted once per file where they were
                // added.
                report.policyWatcher += ("<table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\n" +
                    "    <tbody>\n" +
                    "        <tr>\n" +
                    "            <td><strong>" + T._("Document type") + "</strong></td>\n" +
                    "            <td width=\"200\"><strong>" + T._("Total documents") + "</strong></td>\n" +
                    "        </tr>\n");

                foreach (InitializerContainer dei in docExtsList.Values)
                {
                    report.policyWatcher += ("<tr>\n" +
                        "<td>" + dei.CloneException(m_Object.fileInfo) + "</td>\n" +
                        string.Format("<td>{0}</td>\n" +
                        "</tr>\n", dei.itemContainer));

                    totalDocs += dei.itemContainer;
                }

                report.policyWatcher += ("<tr>\n" +
                    " <td><strong>" + T._("Total documents to print") + "</strong></td>\n" +
                    string.Format(" <td><strong>{0}</strong></td>\n", totalDocs) +
                    "</tr>\n" +
                    "</tbody>\n" +
                    "</table>\n" +
                    "</body>\n" +
                    "</html>\n");


                // The text report repeats the HTML figures as semicolon-separated lines, including
                // the same optional black-and-white and colour fields.
                report.m_GetterWatcher += string.Format("Total estimated pages to print;{0}", totalEstimatedPages);
                if (report._ResolverWatcher)
                    report.m_GetterWatcher += string.Format(";{0};{1}", cliSum, cliTotal);
                report.m_GetterWatcher += "\n";

                report.m_GetterWatcher += "Document type;Total documents\n";
                foreach (InitializerContainer dei in docExtsList.Values)
                {
                    report.m_GetterWatcher += string.Format("{0};{1}\n", dei.CloneException(m_Object.fileInfo), dei.itemContainer);
                }
                report.m_GetterWatcher += string.Format("Total documents to print;{0}\n", totalDocs);

                // The outputs are assigned only here, so every failure path leaves them null.
                init = report.policyWatcher;
                counter = report.m_GetterWatcher;
                return true;
            }
            catch
            {
                // Nothing to do
            }
            finally
            {
                // Runs on every exit: success, early return, and the swallowed exception. The
                // loading panel is always hidden and the state returned to Init.
                LoadFilesPanelVisible = Visibility.Collapsed;
                PrintWatcher(StructModelVisitor.Init);
            }
            return false;
        }

        /// <summary>
        /// Counts one document under a key. The key is the extension of attr for FileType.OTHER,
        /// and the enum name otherwise; for example, an XLS spec gives "XLS". The first occurrence
        /// creates an entry with a count of 1, and each later one increments it.
        /// </summary>
        internal void ReadThread(FileType spec, string attr, int proccount, Dictionary<string, InitializerContainer> second2)
        {
            string ext = spec == FileType.OTHER  ? FSExtensions.GetExtLower(attr) : spec.ToString();

            if (second2.ContainsKey(ext))
            {
                second2[ext].itemContainer++;
            }
            else
            {
                second2[ext] = new InitializerContainer()
                {
                    callbackContainer = spec,
                    errorContainer = ext,
                    itemContainer = 1
                };
            }
        }

        private void ComputeThread()
        {
            FeaturedProductPanel.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Opens the current entry's link through the shell. It does nothing when the list is null
        /// or _Connection is past its end.
        /// </summary>
        private void IncludeThread(object sender, MouseButtonEventArgs e)
        {
            if (m_Observer != null && _Connection < m_Observer.Count)
                Win_.ShellExecute(_Dispatcher.EnableUtils(m_Observer[_Connection].RemoveSingleton()));
        }

        private void RemoveThread(object sender, RoutedEventArgs e)
        {
            FeaturedProductPanel.Visibility = Visibility.Collapsed;
        }

        private void CountThread()
        {
            // A null property name makes WPF re-read every binding on the window.
            OnPropertyChanged(null);
        }

        private void FlushThread()
        {
            // An empty name refreshes all bindings of each row item.
            foreach (AccountContainer fi in FileList_view.Items)
                fi.OnPropertyChanged("");
        }

        private void RevertThread()
        {
            // The selection is copied into a list first, because the loop changes the collection
            // that SelectedItems reflects. The DataContext is detached while each item goes
            // through ConcatModel, then reattached and refreshed.
            var selectedItems = FileList_view.SelectedItems.Cast<AccountContainer>().ToList();
            FileList_view.DataContext = null;
            selectedItems.ForEach(new Action<AccountContainer>(ConcatModel));
            FileList_view.DataContext = FileList;
            FileList_view.Items.Refresh();
            CountThread();
            ChangeContainer(string.Format("{0} files(s) were removed from the list", selectedItems.Count));
        }

        private void ValidateContainer()
        {
            var removeItems = new List<AccountContainer>();
            // Matches are collected before any removal, because changing FileList while Where
            // enumerates it would throw. Items flagged _ProxyContainer also have their file
            // deleted from disk.
            removeItems.AddRange(FileList.Where<AccountContainer>(new Func<AccountContainer, bool>(TaskMessage.AlgoContainerMessage._CreatorWatcher.SearchList)));
            if (!removeItems.IsEmpty())
            {
                foreach (AccountContainer fileInfo in removeItems)
                {
                    if (fileInfo._ProxyContainer)
                        FSExtensions.DeleteFile(fileInfo.ConcatAlgo());
                    FileList.Remove(fileInfo);
                }
                // If no remaining item satisfies DefineList, the list is emptied and the window
                // returns to Init.
                if (!FileList.Any<AccountContainer>(new Func<AccountContainer, bool>(TaskMessage.AlgoContainerMessage._CreatorWatcher.DefineList)))
                {
                    FileList.Clear();
                    PrintWatcher(StructModelVisitor.Init);
                }
                FileList_view.Items.Refresh();
                CountThread();
            }
        }

        private void TestContainer()
        {
            // Deletes the files of items flagged _ProxyContainer but leaves the items in the list.
            foreach (AccountContainer accountContainer in FileList)
            {
                if (accountContainer._ProxyContainer)
                    FSExtensions.DeleteFile(accountContainer.ConcatAlgo());
            }
        }

        /// <summary>
        /// Resets every item to Waiting and leaves a cancellation by returning to Init. It also
        /// drops the m_Callback, m_Item and pool references.
        /// </summary>
        internal void ConcatContainer()
        {
            foreach (AccountContainer accountContainer in FileList)
                accountContainer.m_InfoContainer = AccountContainer.Status.Waiting;
            FileList_view.Items.Refresh();
            CountThread();
            if (ForgotWatcher() == StructModelVisitor.Cancelling)
                PrintWatcher(StructModelVisitor.Init);
            m_Callback = null;
            m_Item = null;
            pool = null;
        }

        private bool ForgotContainer()
        {
            // True if any item in the whole list is Completed.
            foreach (AccountContainer f in FileList)
            {
                if (f.m_InfoContainer == AccountContainer.Status.Completed)
                    return true;
            }
            return false;
        }

        private bool PrintContainer()
        {
            // The same check, limited to the selected rows.
            foreach (AccountContainer selectedItem in FileList_view.SelectedItems)
            {
                if (selectedItem.m_InfoContainer == AccountContainer.Status.Completed)
                    return true;
            }
            return false;
        }

        private int EnableContainer()
        {
            int num = 0;
            foreach (AccountContainer fileInfo in FileList)
            {
                if (fileInfo.m_InfoContainer == AccountContainer.Status.Completed)
                    ++num;
            }
            return num;
        }

        private void AddContainer()
        {
            // Clears the list only on an explicit Yes. Closing the box counts as a refusal.
            if (RichMsgBox.Show(T._("Do you really want to clear the list?"), T._("Confirm"), RichMsgBox.ButtonKind.YesNo, MessageBoxImage.Question, null, RichMsgBox.Flags.None) != RichMsgBox.Result.Yes)
                return;
            FileList.Clear();
            PrintWatcher(StructModelVisitor.Init);
        }

        public ObservableCollection<FactoryModel> HistoryList
        {
            get => _Process;
            private set
            {
                _Process = value;
            }
        }

        private void PrepareContainer()
        {
            // Shows the history pane once. If it is already visible, NewContainer is not called
            // again and the row height is not reset to 90.
            if (History_grd.Visibility == Visibility.Visible)
                return;
            NewContainer();
            History_grd.Visibility = Visibility.Visible;
            AdditionalPane_spt.Visibility = Visibility.Visible;
            AdditionalPane_row.Height = new GridLength(90.0);
            AdditionalPane_row.MinHeight = 90.0;
        }

        internal void ChangeContainer(string value)
        {
            // Past 4096 entries the history is cleared, and the column width returns to automatic
            // (NaN) so it can shrink again.
            if (HistoryList.Count > 4096)
            {
                HistoryList.Clear();
                reg.Width = double.NaN;
            }
            var hr = new FactoryModel()
            {
                Date = DateTime.Now,
                Message = value,
            };
            HistoryList.Add(hr);
            // The column widens to the measured text plus 24 pixels when the new line is wider,
            // but never narrows while entries remain.
            var tsz = Func.GetTextSize(value, History_view.FontFamily, History_view.FontSize, History_view.FontStyle, History_view.FontWeight, History_view.FontStretch);
            tsz.Width += 24;
            if (tsz.Width > reg.ActualWidth)
                reg.Width = tsz.Width;
            History_view.ScrollIntoView(hr);
        }

        /// <summary>
        /// Reloads the localization data with its default load, then applies it.
        /// </summary>
        internal void VerifyContainer()
        {
            mapping.ConcatProperty();
            mapping.Load();
            InitContainer();
        }

        /// <summary>
        /// Loads localization from the given asset and applies it.
        /// </summary>
        internal void UpdateContainer(string asset)
        {
            mapping.Load(asset);
            InitContainer();
        }

        private void InitContainer()
        {
            // The language is applied directly on the UI thread. From any other thread ForgotModel
            // is sent synchronously through the dispatcher. refreshExecutorSettings is set in both
            // cases.
            if (Application.Current.Dispatcher.CheckAccess())
            {
                WPFLocalization.SetLanguage(_Dispatcher.regComparator, "Localization");
                InitThread(m_Facade.filterComparator);
                ReadComparator();
            }
            else
                _Dispatcher.Dispatcher.Invoke(new Action(ForgotModel));
            m_Object.refreshExecutorSettings = true;
        }

        private DateTime CheckNewVerDate
        {
            get => worker;
            set
            {
                worker = value;
            }
        }

        public string CalculateContainer()
        {
            return _Dispatcher.templateComparator.GetUserAgent();
        }

        /// <summary>
        /// Decides whether an automatic update check is due. It returns false when
        /// m_Facade.invocationComparator is off. A last-check date that cannot be read becomes
        /// MinValue, which forces a check. It returns false only when the last check is in the past
        /// and less than 7 days old: 3 days ago gives false, 8 days ago or a future date gives
        /// true.
        /// </summary>
        private bool CancelContainer()
        {
            if (!m_Facade.invocationComparator)
                return false;

            DateTime lastDate;
            DateTime currentDate = DateTime.Now;
            try
            {
                lastDate = m_Facade._ImporterComparator;
            }
            catch
            {
                lastDate = DateTime.MinValue;
            }
            if (lastDate != DateTime.MinValue)
                if (lastDate < currentDate)
                    if ((currentDate - lastDate).TotalDays < 7)
                        return false;
            return true;
        }

        private void PostContainer(object sender, RoutedEventArgs e)
        {
            Dispatcher.Invoke(new Action(PrintModel));
        }

        /// <summary>
        /// forceCheck skips the 7-day rule and also shows the "latest version" box, which otherwise
        /// is only logged. If verification fails it returns false without updating the last-check
        /// date. Exceptions are not caught here; they pass out after the finally block has run
        /// EnableModel.
        /// </summary>
        internal bool CheckForUpdates(bool forceCheck = false)
        {
            if (!forceCheck)
                if (!CancelContainer())
                    return false;

            try
            {
                var ctx = new ContextComparatorConsumer();
                ctx.printerWatcher = this;
                ctx.m_AdvisorWatcher = "";
                Dispatcher.Invoke(new Action(ctx.RestartList));
                ctx.m_ServerWatcher = new PrintConductor.Common.PredicateModel(11, 0);
                if (!ctx.m_ServerWatcher.VerifySingleton(_Dispatcher.VerifyUtils(""), ctx.m_AdvisorWatcher, _Dispatcher.contextComparator))
                    return false;

                if (ctx.m_ServerWatcher.UpdateSingleton())
                {
                    Application.Current.Dispatcher.Invoke(new Action(ctx.CompareList));
                }
                else
                {
                    string msg = T._("You are using the latest version. No new updates are available.");
                    config.Info(msg);
                    if (forceCheck)
                        RichMsgBox.Show(msg, T._("Information"), RichMsgBox.ButtonKind.OK, MessageBoxImage.Asterisk, null, RichMsgBox.Flags.None);
                }

                // The timestamp is recorded only after a completed query, so a failed check is
                // retried on the next call.
                m_Facade._ImporterComparator = DateTime.Now;
            }
            finally
            {
                Dispatcher.Invoke(new Action(EnableModel));
            }
            return true;
        }

        private void SortContainer()
        {
            // Does nothing unless DefineAuthentication is true at the start. Each ShowAsWizardPage
            // returns the next page to show, or null to end the wizard.
            if (!activation.DefineAuthentication())
                return;
            m_Object.m_ItemComparator = true;
            VisitContainer();
            var srcDialog = new AccountContainerDic(this);
            Value nextDialog = srcDialog;
            do
            {
                nextDialog = nextDialog.ShowAsWizardPage();
            }
            while (nextDialog != null);

            // The result is checked again after the wizard. m_ItemComparator is cleared only on
            // success. On failure the message is shown and logged as a warning under a redirected
            // record.
            if (activation.DefineAuthentication())
            {
                m_Object.m_ItemComparator = false;
                config.Ok("Activation successfully completed");
            }
            else
            {
                m_Object.m_ItemComparator = true;
                string msg = string.Format(T._("Your version of {0} has not been activated yet. Please note that the program will add one report page to the printer queue if not activated.\n\nPlease activate {1} automatically or manually with the help of our web form.\n"), "Print Conductor", "Print Conductor");
                RichMsgBox.Show(msg, T._("Information"), RichMsgBox.ButtonKind.OK, MessageBoxImage.Asterisk, null, RichMsgBox.Flags.None);
                var rec = config.RedirectOutputTo(config.NewRec_Warning("Activation failed"));
                config.Warning(msg);
                config.RestoreOutput(rec);
            }
            VisitContainer();
        }

        /// <summary>
        /// Loads a file list from asset and reports the number of entries added through util. It
        /// returns OK, FileListEmpty when nothing was added, or FileListLoadFailed. Log output goes
        /// to a record that first reads as a failure; the finally block rewrites it as success or
        /// appends the error description.
        /// </summary>
        internal RC PatchContainer(string asset, bool appendreg, out int util, bool usevar12)
        {
            util = 0;
            RC ret = RC.FileListLoadFailed;

            var redir_ = config.RedirectOutputTo(config?.NewRec("Load file list \"" + asset + "\" failed", highlightType: "e"));

            try
            {
                // The stem is taken before asset may be replaced by the temporary file, so
                // specification gets the name of the list the user chose.
                string filestem = LongPath.GetFileNameWithoutExtension(asset);

                FileType fileType;
                if (m_Object.fileInfo.GetFileType(asset, out fileType, false) == RC.OK)
                {
                    switch (fileType)
                    {
                        case FileType.XLS:
                        case FileType.XJDFJMF:
                        case FileType.CSV:

                            // Spreadsheet-style lists are converted into a temporary ini file
                            // using the listed column headers, passed through MapContainer, and
                            // then parsed in place of the original. Early returns here still pass
                            // through the finally logging.
                            string tmp_fn = FSExtensions.GetUniqueFilepath(m_Object.TempFolderPath, "import", "ini");

                            ret = m_Object.ConvertExcelToIniFile(asset, tmp_fn, new List<string>()
                            {
                                "#file", "#copies", "#trayname", "#duplex", "#pages", "#orientation", "#papersize", "#color", "#customtext",
                                "#customtext(*)", "#customtext_*", "#collage_xy"
                            });

                            if (ret != RC.OK)
                                return ret;

                            ret = MapContainer(tmp_fn);
                            if (ret != RC.OK)
                                return ret;

                            asset = tmp_fn;
                            break;
                    }
                }

                List<FieldContainer> parameters;
                // If GetFileType fails, the file is parsed as it is. appendreg makes
                // SetupComparator run before the entries are added.
                if (DefineContainer(asset, out parameters) > 0 && !parameters.IsNullOrEmpty())
                {
                    if (appendreg)
                        SetupComparator();

                    util = MoveContainer<FieldContainer>(HTMLToken.EqualsToken, parameters, null, 0);

                    if (util > 0)
                    {
                        if (usevar12)
                            specification = filestem;

                        ret = RC.OK;
                    }
                    else
                        ret = RC.FileListEmpty;
                }
                else
                {
                    config.Warning("No files found in the file-list. May be invalid file-list format");
                    ret = RC.FileListLoadFailed;
                }

            }
            catch (Exception e)
            {
                config.Error(e.ToString());
                ret = RC.FileListLoadFailed;
            }
            finally
            {
                if (ret == RC.OK)
                {
                    // When a converted list is loaded, asset now holds the temporary path, and the
                    // message names that file.
                    var message = string.Format("File list \"{0}\" loaded. Found {1} file(s)", asset, util);
                    config.RestoreOutput(redir_.Set(message, highlightType: "io"));
                    ChangeContainer(message);
                }
                else
                {
                    redir_.text += (": " + ret.GetDescription());
                    config.RestoreOutput(redir_.Set(ret));
                }
            }
            return ret;
        }

        private string SearchContainer(string item, string ivk)
        {
            // Only paths starting with a dot are resolved against item. For example,
            // "..\docs\a.pdf" with item "C:\lists" becomes "C:\docs\a.pdf". Other relative paths,
            // such as "docs\a.pdf", are returned unchanged.
            if (ivk.StartsWith("..") || ivk.StartsWith("."))
                ivk = LongPath.GetFullPath(LongPath.Combine(item, ivk));
            return ivk;
        }
    }
}
