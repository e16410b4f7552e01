/*
 * Builds a print estimate for the file list as HTML and semicolon-separated text, and manages the
 * list and window around it. RemoveMapping walks the chosen files in order and adds folder, start
 * and end cover pages. It applies copy counts and, if asked, splits pages into color and
 * black-and-white. It caches each file's single-copy page count in consumerWrapper so later runs
 * skip the query. The other methods remove, reset or count list entries and delete flagged
 * temporary files from disk. They also keep a capped history log, reload settings on the UI
 * thread, decide when an update check is due and run the activation wizard.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using PrintConductor.Classes;
using PrintConductor.Common;
using PrintConductor.Definitions;
using PrintConductor.Records;
using PrintConductor.Schemes;
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace PrintConductor.Structs
{
    public partial class Advisor
    {
        /// <summary>
        /// Returns false with both outputs null on cancel, on a cover-page setup failure or on any
        /// exception; the finally block always hides the loading panel and sets status back to
        /// Ready. On success html and csv hold the finished report text.
        /// </summary>
        internal bool RemoveMapping(out string html, out string csv, bool countColors)
        {
            // The report is a struct, so it is passed by ref to every helper; their appended text
            // must land in this local, and a copy would silently lose those rows.
            InvocationMethodClass report = default(InvocationMethodClass);
            // When countColors is true, the totals row in both outputs gets two extra values
            // (color and black-and-white), and per-file color analysis is done instead of a plain
            // page count.
            report.contextStatus = countColors;
            html = null;
            csv = null;
            try
            {
                DefineImporter(ref report);
                PopImporter(ref report);
                Dictionary<string, ErrorWrapper> docTypes = new Dictionary<string, ErrorWrapper>();
                int totalDocs = 0;
                int totalPages = 0;
                int totalColorPages = 0;
                int totalBWPages = 0;
                // Status goes to Analyzing and the loading panel is shown; the DoEvents call lets
                // the window repaint before the long per-file loop starts.
                SetupStatus(FilterStrategySerializer.Analyzing);
                LoadFilesPanelVisible = Visibility.Visible;
                VisitorWrapper.DisableSingleton();
                Func.DoEvents();
                // Each cover type gets an entry here only when its print flag is on, and the loop
                // reads an entry only under that same flag, so the lookups in the loop always find
                // their key.
                Dictionary<CoverPageType, HelperMethodClass> coverPages = new Dictionary<CoverPageType, HelperMethodClass>();
                Dictionary<string, MethodStatusRecord> pageSizes = new Dictionary<string, MethodStatusRecord>();

                // Each enabled cover type is resolved once, before any file is read; a non-OK
                // result from MapMapping aborts the whole estimate with false, and the finally
                // block still resets the UI.
                if (m_Event.PrintFolderCoverPage)
                {
                    HelperMethodClass folderCover;
                    if (MapMapping(CoverPageType.Folder, report.contextStatus, out folderCover) != RC.OK)
                        return false;
                    coverPages[CoverPageType.Folder] = folderCover;
                }
                if (m_Event.PrintCoverPage)
                {
                    HelperMethodClass startCover;
                    if (MapMapping(CoverPageType.Start, report.contextStatus, out startCover) != RC.OK)
                        return false;
                    coverPages[CoverPageType.Start] = startCover;
                }
                if (m_Event.PrintEndCoverPage)
                {
                    HelperMethodClass endCover;
                    if (MapMapping(CoverPageType.End, report.contextStatus, out endCover) != RC.OK)
                        return false;
                    coverPages[CoverPageType.End] = endCover;
                }

                VisitorWrapper previous = null;
                int index = 1;
                // With zero or one selected item the whole list is estimated; with two or more,
                // only the selection is.
                IList files = FileList_view.SelectedItems.Count <= 1 ? FileList_view.Items : FileList_view.SelectedItems;
                foreach (VisitorWrapper file in files)
                {
                    // Cancel is checked once per file; returning from inside try still runs the
                    // finally block.
                    if (ConcatStatus() == FilterStrategySerializer.Canceling)
                        return false;
                    // Files for which PrintSingleton returns false add nothing to any total, row
                    // or document count, and do not advance the progress index.
                    if (!file.PrintSingleton())
                        continue;

                    LoadingFiles_txt.Text = string.Format(T._("Get file info... ({0} of {1})", ""), index++, FileList_view.Items.Count);
                    LoadingFile_txt.Text = file.ConcatReg();
                    Func.DoEvents();

                    if (creator._VisitorStrategy && m_Event.PrintFolderCoverPage)
                    {
                        // A folder cover is emitted whenever the folder differs from the previous
                        // processed file's, compared ignoring case, so a run of files from one
                        // folder gets a single cover. Its pages are added once, never multiplied
                        // by copies.
                        if (previous == null || !file.Path.Equals(previous.Path, StringComparison.InvariantCultureIgnoreCase))
                        {
                            HelperMethodClass cover = coverPages[CoverPageType.Folder];
                            // The cover's name template has its NAME placeholder replaced; the row
                            // name and document-type key come from this text.
                            string coverName = cover.filter.Replace("NAME", DisableMapping(file.ConcatReg()));
                            PushImporter(coverName, cover._Order, cover._Product, cover.helper, ref report);
                            AddMapping(cover._Proccesor, coverName, cover._Order, docTypes);
                            totalPages += cover._Order;
                            totalColorPages += cover._Product;
                            totalBWPages += cover.helper;
                        }
                    }
                    // previous is updated for every processed file, even when covers are off, so
                    // the folder comparison always looks at the last file that passed the filter.
                    previous = file;

                    // A file's own copy setting wins over the job default. It multiplies the
                    // file's pages and, unless cover mode is Once, the start and end covers.
                    int copies = file.methodStrategy?.m_StructWrapper ?? m_Event.ps.CopiesConsiderAsInPrinter;

                    if (creator._VisitorStrategy && m_Event.PrintCoverPage)
                    {
                        HelperMethodClass cover = coverPages[CoverPageType.Start];
                        string coverName = cover.filter.Replace("NAME", LongPath.GetFileNameWithoutExtension(file.ConcatReg()));
                        PushImporter(coverName, cover._Order, cover._Product, cover.helper, ref report);
                        AddMapping(cover._Proccesor, coverName, cover._Order, docTypes);
                        // Once mode counts the cover a single time per file; otherwise per copy.
                        // Example: a 1-page start cover with 3 copies adds 1 page in Once mode and
                        // 3 pages otherwise.
                        if (m_Event.ps.coverPageMode == CoverPageMode.Once)
                        {
                            totalPages += cover._Order;
                            totalColorPages += cover._Product;
                            totalBWPages += cover.helper;
                        }
                        else
                        {
                            totalPages += cover._Order * copies;
                            totalColorPages += cover._Product * copies;
                            totalBWPages += cover.helper * copies;
                        }
                    }

                    int pages = 0;
                    int colorPages = 0;
                    int bwPages = 0;
                    if (report.contextStatus)
                    {
                        // The printer counts as black-and-white only when the job uses the
                        // printer's default color mode and its default page settings report no
                        // color.
                        bool printerIsBW = m_Event.ps.colorMode == PrinterColorMode.Default && !m_Event.ps.selectedPrinterSettings.DefaultPageSettings.Color;
                        bool allBW = false;
                        // A file's own color mode takes precedence over the job's. Grayscale, or
                        // Default on a black-and-white printer, means every page is counted as
                        // black-and-white, so the plain page count is used instead of per-page
                        // color analysis.
                        if (file.methodStrategy == null)
                        {
                            if (m_Event.ps.colorMode == PrinterColorMode.Grayscale || printerIsBW)
                                allBW = true;
                        }
                        else if (file.methodStrategy.m_PredicateWrapper == PrinterColorMode.Grayscale || (file.methodStrategy.m_PredicateWrapper == PrinterColorMode.Default && printerIsBW))
                        {
                            allBW = true;
                        }

                        // Types that cannot be multipage are fixed at one page before either
                        // counting path, overwriting any cached count.
                        if (!FilesInfo.CanBeMultipage(file.connectionWrapper))
                            file.consumerWrapper = 1;

                        if (allBW)
                        {
                            // A cached count above zero is reused; otherwise the page count is
                            // queried and cached, and a failed query counts the file as one page.
                            if (file.consumerWrapper > 0)
                            {
                                pages = file.consumerWrapper;
                            }
                            else if (m_Event.GetPagesCount(file.ConcatReg(), file.Archive, out pages, creator.m_ServiceStrategy, creator.m_MerchantStrategy, m_Event.srcPwd) == RC.OK)
                            {
                                file.consumerWrapper = pages;
                            }
                            else
                            {
                                file.consumerWrapper = 1;
                                pages = 1;
                            }
                            // All pages of this file count as black-and-white and none as color.
                            bwPages = file.consumerWrapper;
                            colorPages = 0;
                        }
                        else if (m_Event.GetColorBWPagesCount(file.ConcatReg(), file.Archive, out pages, out colorPages, out bwPages, creator.m_ServiceStrategy, m_Event.srcPwd) == RC.OK)
                        {
                            // On success the analyzed total is cached, so the next estimate can
                            // reuse it if the file turns out all black-and-white.
                            file.consumerWrapper = pages;
                        }
                        else
                        {
                            // A failed color analysis counts the file as one color page and no
                            // black-and-white pages.
                            file.consumerWrapper = 1;
                            pages = 1;
                            colorPages = 1;
                            bwPages = 0;
                        }
                    }
                    else if (file.consumerWrapper > 0)
                    {
                        // Without color counting, the order is: cached count, then a fixed single
                        // page for non-multipage types, then a queried count; a failed query
                        // counts as one page. Color and black-and-white counts stay zero here.
                        pages = file.consumerWrapper;
                    }
                    else if (!FilesInfo.CanBeMultipage(file.connectionWrapper))
                    {
                        file.consumerWrapper = 1;
                        pages = 1;
                    }
                    else if (m_Event.GetPagesCount(file.ConcatReg(), file.Archive, out pages, creator.m_ServiceStrategy, creator.m_MerchantStrategy, m_Event.srcPwd) == RC.OK)
                    {
                        file.consumerWrapper = pages;
                    }
                    else
                    {
                        file.consumerWrapper = 1;
                        pages = 1;
                    }

                    m_Iterator._InvocationStrategy._IssuerStrategy = false;
                    List<Tuple<int, decimal, decimal>> sizes;
                    Measurement.Unit unit;
                    List<Tuple<int, bool>> colorInfo;
                    if (m_Iterator._InvocationStrategy._IssuerStrategy
                        && m_Event.GetPageSizes(file.ConcatReg(), file.Archive, "all", creator.m_ServiceStrategy, m_Event.srcPwd, out sizes, out unit) == RC.OK
                        && m_Event.GetColorInfoPageList(file.ConcatReg(), file.Archive, "all", m_Event.srcPwd, out colorInfo) == RC.OK
                        && sizes.Count == colorInfo.Count)
                    {
                        int page = 0;
                        foreach (Tuple<int, decimal, decimal> size in sizes)
                        {
                            MethodStatusRecord record = new MethodStatusRecord
                            {
                                m_BaseWrapper = Math.Round(size.Item2, 2),
                                _FilterWrapper = Math.Round(size.Item3, 2),
                                proccesorWrapper = unit,
                                _ProductWrapper = colorInfo[page].Item2,
                                helperWrapper = 1
                            };
                            if (pageSizes.ContainsKey(record.Key))
                                pageSizes[record.Key].helperWrapper++;
                            else
                                pageSizes[record.Key] = record;
                            page++;
                        }
                    }

                    // Copies are applied after caching, so consumerWrapper keeps the single-copy
                    // count. Example: 4 pages (2 color, 2 black-and-white) with 3 copies adds 12,
                    // 6 and 6 to the totals and to the file's row.
                    pages *= copies;
                    totalPages += pages;
                    colorPages *= copies;
                    totalColorPages += colorPages;
                    bwPages *= copies;
                    totalBWPages += bwPages;
                    // The file gets one report row with its copy-adjusted counts. AddMapping
                    // counts it as one document whatever the copy count.
                    PushImporter(file.ConcatReg(), pages, colorPages, bwPages, ref report);
                    AddMapping(file.connectionWrapper, file.ConcatReg(), pages, docTypes);

                    // The end cover is appended after the file's own row and follows the same
                    // Once-or-per-copy rule as the start cover.
                    if (creator._VisitorStrategy && m_Event.PrintEndCoverPage)
                    {
                        HelperMethodClass cover = coverPages[CoverPageType.End];
                        string coverName = cover.filter.Replace("NAME", LongPath.GetFileNameWithoutExtension(file.ConcatReg()));
                        PushImporter(coverName, cover._Order, cover._Product, cover.helper, ref report);
                        AddMapping(cover._Proccesor, coverName, cover._Order, docTypes);
                        if (m_Event.ps.coverPageMode == CoverPageMode.Once)
                        {
                            totalPages += cover._Order;
                            totalColorPages += cover._Product;
                            totalBWPages += cover.helper;
                        }
                        else
                        {
                            totalPages += cover._Order * copies;
                            totalColorPages += cover._Product * copies;
                            totalBWPages += cover.helper * copies;
                        }
                    }
                }

                // The totals row is followed by closing table tags. The color and black-and-white
                // cells are added only when colors are counted.
                report.m_CandidateStatus += "<tr>\n   <td><strong>" + T._("Total estimated pages to print", "") + "</strong></td>\n" + string.Format("   <td><strong>{0}</strong></td>\n", totalPages);
                if (report.contextStatus)
                    report.m_CandidateStatus += string.Format("   <td><strong>{0}</strong></td>\n", totalColorPages) + string.Format("   <td><strong>{0}</strong></td>\n", totalBWPages);
                report.m_CandidateStatus += "   </tr>\n  </tbody>\n</table>\n<p>&nbsp;</p>\n";

                if (m_Iterator._InvocationStrategy._IssuerStrategy)
                {
                    report.m_CandidateStatus += "<table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\n    <tbody>\n        <tr>\n            <td><strong>" + T._("Page size and color", "") + "</strong></td>\n            <td width=\"200\"><strong>" + T._("Total pages", "") + "</strong></td>\n        </tr>\n";
                    List<MethodStatusRecord> sizeList = pageSizes.Values.ToList();
                    sizeList.Sort(DispatcherImporterDef.iteratorStatus.CalculateAuthentication);
                    foreach (MethodStatusRecord record in sizeList)
                        report.m_CandidateStatus += "<tr>\n<td>" + record.Name() + "</td>\n" + string.Format("<td>{0}</td>\n</tr>\n", record.helperWrapper);
                    report.m_CandidateStatus += "</tbody>\n</table>\n<p>&nbsp;</p>\n";
                }

                // One row is written per distinct key built by AddMapping, covers included.
                // totalDocs sums those counts, so every emitted cover also counts as a document.
                report.m_CandidateStatus += "<table align=\"center\" border=\"1\" cellpadding=\"10\" cellspacing=\"0\" style=\"width:100%\">\n    <tbody>\n        <tr>\n            <td><strong>" + T._("Document type", "") + "</strong></td>\n            <td width=\"200\"><strong>" + T._("Total documents", "") + "</strong></td>\n        </tr>\n";
                foreach (ErrorWrapper docType in docTypes.Values)
                {
                    report.m_CandidateStatus += "<tr>\n<td>" + docType.ComputeSingleton(m_Event.fileInfo) + "</td>\n" + string.Format("<td>{0}</td>\n</tr>\n", docType._ParamWrapper);
                    totalDocs += docType._ParamWrapper;
                }
                // This last append closes the table, body and html elements, ending the HTML text.
                report.m_CandidateStatus += "<tr>\n <td><strong>" + T._("Total documents to print", "") + "</strong></td>\n" + string.Format(" <td><strong>{0}</strong></td>\n", totalDocs) + "</tr>\n</tbody>\n</table>\n</body>\n</html>\n";

                // The text output separates fields with semicolons and repeats the HTML totals and
                // document-type rows in the same order.
                report._DicStatus += string.Format("Total estimated pages to print;{0}", totalPages);
                if (report.contextStatus)
                    report._DicStatus += string.Format(";{0};{1}", totalColorPages, totalBWPages);
                report._DicStatus += "\n";
                report._DicStatus += "Document type;Total documents\n";
                foreach (ErrorWrapper docType in docTypes.Values)
                    report._DicStatus += string.Format("{0};{1}\n", docType.ComputeSingleton(m_Event.fileInfo), docType._ParamWrapper);
                report._DicStatus += string.Format("Total documents to print;{0}\n", totalDocs);

                // The outputs are assigned only here, so every failed or cancelled run leaves them
                // null.
                html = report.m_CandidateStatus;
                csv = report._DicStatus;
                return true;
            }
            catch
            {
                // Any exception during the estimate is swallowed and reported only as false.
                return false;
            }
            finally
            {
                LoadFilesPanelVisible = Visibility.Collapsed;
                SetupStatus(FilterStrategySerializer.Ready);
            }
        }

        /// <summary>
        /// Unknown file types are keyed by their lowercase extension, so each extension gets its
        /// own row; known types are grouped under the enum name. A repeated key only increments its
        /// count, and a new key starts at 1.
        /// </summary>
        internal void AddMapping(FileType fileType, string fileName, int pages, Dictionary<string, ErrorWrapper> docTypes)
        {
            string key = fileType == FileType.Unknown ? FSExtensions.GetExtLower(fileName) : fileType.ToString();
            if (docTypes.ContainsKey(key))
            {
                docTypes[key]._ParamWrapper++;
                return;
            }
            docTypes[key] = new ErrorWrapper { m_PolicyWrapper = fileType, m_PublisherWrapper = key, _ParamWrapper = 1 };
        }

        /// <summary>
        /// Hides the featured-product panel.
        /// </summary>
        private void DestroyMapping()
        {
            FeaturedProductPanel.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Opens the current item's link through the shell. Nothing happens when the list is null
        /// or the index is past its end.
        /// </summary>
        private void CountMapping(object sender, MouseButtonEventArgs e)
        {
            if (_Property != null && _Item < _Property.Count)
                Win32.ShellExecute(m_Iterator.CustomizeValue(_Property[_Item].InstantiateAuthentication()));
        }

        private void FindMapping(object sender, RoutedEventArgs e)
        {
            FeaturedProductPanel.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Raises change notification with a null property name, which data binding treats as a
        /// change to every property.
        /// </summary>
        private void RevertMapping()
        {
            OnPropertyChanged(null);
        }

        /// <summary>
        /// Sends an empty-name change notification for each file so every bound column of every row
        /// is re-read.
        /// </summary>
        private void PatchWrapper()
        {
            foreach (VisitorWrapper file in FileList_view.Items)
                file.OnPropertyChanged("");
        }

        /// <summary>
        /// The selection is copied into a list first, because removing items changes SelectedItems
        /// while it is being walked. The view's DataContext is detached during removal and restored
        /// afterwards, and a history line records how many were removed.
        /// </summary>
        private void SortWrapper()
        {
            List<VisitorWrapper> selected = FileList_view.SelectedItems.Cast<VisitorWrapper>().ToList();
            FileList_view.DataContext = null;
            selected.ForEach(ConcatImporter);
            FileList_view.DataContext = FileList;
            FileList_view.Items.Refresh();
            RevertMapping();
            InstantiateWrapper(string.Format("{0} files(s) were removed from the list", selected.Count));
        }

        /// <summary>
        /// Matches are copied into a separate list before removal, since removing from FileList
        /// while enumerating the Where query would throw. Returns at once when nothing matches.
        /// </summary>
        private void VisitWrapper()
        {
            List<VisitorWrapper> toRemove = new List<VisitorWrapper>();
            toRemove.AddRange(FileList.Where(DispatcherImporterDef.iteratorStatus.CallAuthentication));
            if (EnumerableExtensions.IsEmpty(toRemove))
                return;

            foreach (VisitorWrapper file in toRemove)
            {
                // Entries flagged by _StateWrapper have their file deleted from disk before the
                // entry leaves the list.
                if (file._StateWrapper)
                    FSExtensions.DeleteFile(file.ConcatReg());
                FileList.Remove(file);
            }
            // If no remaining entry satisfies the second check, the list is cleared outright and
            // status goes back to Ready.
            if (!FileList.Any(DispatcherImporterDef.iteratorStatus.CompareAuthentication))
            {
                FileList.Clear();
                SetupStatus(FilterStrategySerializer.Ready);
            }
            FileList_view.Items.Refresh();
            RevertMapping();
        }

        /// <summary>
        /// Deletes the disk files of all flagged entries but leaves every entry in the list.
        /// </summary>
        private void ChangeWrapper()
        {
            foreach (VisitorWrapper file in FileList)
            {
                if (file._StateWrapper)
                    FSExtensions.DeleteFile(file.ConcatReg());
            }
        }

        /// <summary>
        /// Puts every file back to Waiting and refreshes the view. Status changes to Ready only
        /// from Completed, other states are kept, and the three cached fields are cleared.
        /// </summary>
        internal void AssetWrapper()
        {
            foreach (VisitorWrapper file in FileList)
                file.m_WrapperStrategy = VisitorWrapper.Status.Waiting;
            FileList_view.Items.Refresh();
            RevertMapping();
            if (ConcatStatus() == FilterStrategySerializer.Completed)
                SetupStatus(FilterStrategySerializer.Ready);
            m_Identifier = null;
            _Callback = null;
            _Expression = null;
        }

        /// <summary>
        /// True as soon as any file in the whole list is Completed; false for an empty list.
        /// </summary>
        private bool PushWrapper()
        {
            foreach (VisitorWrapper file in FileList)
            {
                if (file.m_WrapperStrategy == VisitorWrapper.Status.Completed)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Same test as PushWrapper, but over the selected items only.
        /// </summary>
        private bool DefineWrapper()
        {
            foreach (VisitorWrapper file in FileList_view.SelectedItems)
            {
                if (file.m_WrapperStrategy == VisitorWrapper.Status.Completed)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Counts Completed files in the whole list; 0 when it is empty.
        /// </summary>
        private int PopWrapper()
        {
            int count = 0;
            foreach (VisitorWrapper file in FileList)
            {
                if (file.m_WrapperStrategy == VisitorWrapper.Status.Completed)
                    count++;
            }
            return count;
        }

        /// <summary>
        /// The list is cleared and status reset only after the user answers Yes.
        /// </summary>
        private void ConcatWrapper()
        {
            if (RichMsgBox.Show(T._("Do you really want to clear the list?", ""), T._("Confirm", ""), RichMsgBox.ButtonKind.YesNo, MessageBoxImage.Question, null, RichMsgBox.Flags.None) == RichMsgBox.Result.Yes)
            {
                FileList.Clear();
                SetupStatus(FilterStrategySerializer.Ready);
            }
        }

        public ObservableCollection<ObjectImporter> HistoryList
        {
            get { return facade; }
            private set { facade = value; }
        }

        /// <summary>
        /// Returns early if the history pane is already visible, so GetWrapper runs only when the
        /// pane is being opened. The extra pane row gets a fixed 90-unit height and minimum.
        /// </summary>
        private void SetupWrapper()
        {
            if (History_grd.Visibility == Visibility.Visible)
                return;
            GetWrapper();
            History_grd.Visibility = Visibility.Visible;
            AdditionalPane_spt.Visibility = Visibility.Visible;
            AdditionalPane_row.Height = new GridLength(90d);
            AdditionalPane_row.MinHeight = 90d;
        }

        /// <summary>
        /// The log is capped. Once it holds more than 4096 entries, it is emptied and the column
        /// width reset to NaN, which lets it size itself again.
        /// </summary>
        internal void InstantiateWrapper(string message)
        {
            if (HistoryList.Count > 4096)
            {
                HistoryList.Clear();
                _Param.Width = double.NaN;
            }
            ObjectImporter item = new ObjectImporter { Date = DateTime.Now, Message = message };
            HistoryList.Add(item);
            Size textSize = Func.GetTextSize(message, History_view.FontFamily, History_view.FontSize, History_view.FontStyle, History_view.FontWeight, History_view.FontStretch);
            // The column only grows to fit a message (text width plus 24 padding) and never
            // shrinks except through the reset above. Example: text 300 wide gives 324, which
            // replaces an actual width of 250.
            textSize.Width += 24d;
            if (textSize.Width > _Param.ActualWidth)
                _Param.Width = textSize.Width;
            History_view.ScrollIntoView(item);
        }

        /// <summary>
        /// Resets the settings object, reloads it, then applies the result to the UI.
        /// </summary>
        internal void ValidateWrapper()
        {
            broadcaster.QueryInstance();
            broadcaster.Load();
            ReflectWrapper();
        }

        /// <summary>
        /// Loads settings from the given file instead, then applies them the same way.
        /// </summary>
        internal void QueryWrapper(string fileName)
        {
            broadcaster.Load(fileName);
            ReflectWrapper();
        }

        private void ReflectWrapper()
        {
            // Language and settings must be applied on the UI thread. From another thread,
            // SetupImporter is marshalled with a synchronous Dispatcher.Invoke.
            if (Application.Current.Dispatcher.CheckAccess())
            {
                WPFLocalization.SetLanguage(m_Iterator.m_ExporterStrategy, "Localization");
                ValidateMapping(in creator.m_ContainerStrategy);
                FindStrategy();
            }
            else
            {
                m_Iterator.Dispatcher.Invoke(new Action(SetupImporter));
            }
            // Set on both paths, so the executor settings are refreshed after every reload.
            m_Event.refreshExecutorSettings = true;
        }

        private DateTime CheckNewVerDate
        {
            get { return algo; }
            set { algo = value; }
        }

        public string RestartWrapper()
        {
            return m_Iterator._HelperStrategy.GetUserAgent();
        }

        private void ExcludeWrapper(object sender, RoutedEventArgs e)
        {
            Dispatcher.Invoke(new Action(InstantiateImporter));
        }

        /// <summary>
        /// Says whether an automatic check is due. It returns false when checks are turned off, or
        /// when the last check is a past time less than 7 days ago. A failed read is treated as
        /// never checked. Example: 3 days ago gives false, 8 days gives true, and a future time
        /// gives true.
        /// </summary>
        private bool InsertWrapper()
        {
            if (!creator.listenerStrategy)
                return false;

            DateTime lastCheck;
            DateTime now = DateTime.Now;
            try
            {
                lastCheck = creator.mockStrategy;
            }
            catch
            {
                lastCheck = DateTime.MinValue;
            }
            if (lastCheck != DateTime.MinValue && lastCheck < now && (now - lastCheck).TotalDays < 7d)
                return false;
            return true;
        }

        internal bool CheckForUpdates(bool forceCheck = false)
        {
            ParameterMethodClass state = new ParameterMethodClass();
            state.identifierStatus = this;
            // Unless forced, the check runs only when InsertWrapper says one is due.
            if (!forceCheck && !InsertWrapper())
                return false;

            // This default text is what the else branch below logs and, when forced, shows.
            state._CallbackStatus = T._("You are using the latest version. No new updates are available.", "");
            bool checkedOk = false;
            try
            {
                ReponseImporterDef check = new ReponseImporterDef();
                check.m_AttributeStatus = state;
                // UI steps go through Func.SafeRun.
                Func.SafeRun(new Action(check.m_AttributeStatus.PrepareAuthentication));
                // The version numbers passed here match the current-version numbers in the update
                // notice below.
                check.m_ExpressionStatus = new UpdateInfo(11, 0);
                string userAgent = RestartWrapper();
                if (!check.m_ExpressionStatus.OrderTag(m_Iterator.ForgotValue(""), userAgent, m_Iterator._QueueStrategy))
                {
                    bool hasUpdate;
                    string newVersion;
                    // If the first query returns false, a second query reports whether an update
                    // exists and its version.
                    if (check.m_ExpressionStatus.MapTag(m_Iterator.OrderValue(""), userAgent, m_Iterator._QueueStrategy, out hasUpdate, out newVersion))
                    {
                        // A new version shows a notice. Without one, a forced check tells the user
                        // they are up to date, while an automatic check stays silent.
                        if (hasUpdate)
                        {
                            ErrorStatus notice = new ErrorStatus();
                            notice.policyStatus = string.Format(T._("The new version of {0} is ready!\n\nYou use version {1}.{2}.\n{0} version {3} is available now.", ""), "Print Conductor", 11, 0, newVersion);
                            Func.SafeRun(new Action(notice.NewAuthentication));
                        }
                        else if (forceCheck)
                        {
                            Func.SafeRun(new Action(check.m_AttributeStatus.StartAuthentication));
                        }
                        checkedOk = true;
                        return true;
                    }
                    // When the second query fails, the check time is still recorded here, so the
                    // next automatic check waits 7 days. The finally block does not stamp it again
                    // because checkedOk is false.
                    creator.mockStrategy = DateTime.Now;
                    checkedOk = false;
                    return false;
                }

                // Reached when the first query returns true. ForgotTag picks between
                // InitAuthentication and logging the default text, which is also shown when the
                // check was forced.
                if (check.m_ExpressionStatus.ForgotTag())
                {
                    Func.SafeRun(new Action(check.InitAuthentication));
                }
                else
                {
                    m_Utils.Info(check.m_AttributeStatus._CallbackStatus);
                    if (forceCheck)
                        Func.SafeRun(new Action(check.m_AttributeStatus.LoginAuthentication));
                }
                checkedOk = true;
            }
            finally
            {
                // A successful run records the check time; CalcAuthentication on the shared state
                // runs on every path, including exceptions.
                if (checkedOk)
                    creator.mockStrategy = DateTime.Now;
                Func.SafeRun(new Action(state.CalcAuthentication));
            }
            return checkedOk;
        }

        /// <summary>
        /// Proceeds only when CompareAdvisor returns true at the start. NewWrapper runs before the
        /// wizard and again after it, whatever the outcome.
        /// </summary>
        private void EnableWrapper()
        {
            if (!activation.CompareAdvisor())
                return;

            m_Event.paramStrategy = true;
            NewWrapper();
            Predicate page = new Val(this);
            // Each wizard page returns the next page to show, and null ends the loop.
            do
            {
                page = page.ShowAsWizardPage();
            } while (page != null);

            // CompareAdvisor is asked again after the wizard. True clears paramStrategy and
            // confirms; false keeps it set, shows the notice and logs a warning.
            if (activation.CompareAdvisor())
            {
                m_Event.paramStrategy = false;
                m_Utils.Ok("Activation successfully completed");
            }
            else
            {
                m_Event.paramStrategy = true;
                string message = string.Format(T._("Your version of {0} has not been activated yet. Please note that the program will add one report page to the printer queue if not activated.\n\nPlease activate {1} automatically or manually with the help of our web form.\n", ""), "Print Conductor", "Print Conductor");
                RichMsgBox.Show(message, T._("Information", ""), RichMsgBox.ButtonKind.OK, MessageBoxImage.Asterisk, null, RichMsgBox.Flags.None);
                // Output is redirected into a new warning record, so the message is written into
                // it, then restored; RestoreOutput must follow the write.
                XmlLogger.Rec rec = m_Utils.RedirectOutputTo(m_Utils.NewRec_Warning("Activation failed"));
                m_Utils.Warning(message);
                m_Utils.RestoreOutput(rec, null);
            }
            NewWrapper();
        }
    }
}
