/*
 * Holds the part of the file-list window that prints a session summary page, saves and restores
 * the window's placement and last file list, and sorts the list view by clicked column headers.
 * Header clicks go through CheckComparator or RateComparator. These store direction and sort index
 * in each header's GridViewColumnTagData and redraw its arrow image. FillComparator then clears
 * the old sort, and ResetComparator attaches the new one, in that order. The param flag chooses
 * between multi-column sorting, where Ctrl-click adds columns and one comparer reads every sorted
 * header, and single-column sorting. The report path appends a synthetic entry to the statistics
 * list and removes it again when printing does not finish with RC.Done.
 */
using Utils;
using Utils.Localization;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Controls;
using System.Windows.Input;
using System.IO;
using Microsoft.Win32;
using TaskProcessor.Communicator;
using TaskProcessor;
using System.Windows.Threading;
using PrintConductor.Visitors;
using System.Windows.Data;
using System.Windows.Media;
using PrintConductor.Consumers;
using System.Windows.Interop;
using PrintConductor.Common;

namespace PrintConductor.Messages
{
    public partial class TaskMessage : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Copies shared objects from the application instance into fields before
        /// InitializeComponent, so they are set before anything the XAML triggers runs. It also
        /// attaches ListContainer to the help click of the shared window chrome style instance.
        /// </summary>
        public TaskMessage()
        {
            _Dispatcher.CancelUtils(this);
            Utils.Styles.WindowChrome_Style.Instance.OnHelpClick += ListContainer;
            m_Facade = _Dispatcher.m_RoleComparator;
            mapping = _Dispatcher.stateComparator;
            config = _Dispatcher.contextComparator;
            m_Object = _Dispatcher.m_RoleComparator._InstanceComparator;
            m_Tokenizer = _Dispatcher.m_RoleComparator._StatusComparator;
            interpreter = _Dispatcher.m_RoleComparator._InterceptorComparator;
            InitializeComponent();

#pragma warning disable 612, 618
            // The as-cast yields null when the dialog is some other control, and then the
            // placeholder text is left unset.
            var pdlg = SelectPrinters_cdp.Dialog as Utils.Controls.SublistSelection_PickerControl;
#pragma warning restore 612, 618
            if (pdlg != null)
                pdlg.Placeholder_Text = T._("Please add at least two printers to this list for \"Printer load balancing\" feature");

            // Lowers the stored minimum size by 64. DestroyComparator adds the 64 back as its
            // layout threshold, so a XAML MinWidth of 800 becomes 736 here and is compared as 800
            // there.
            MinWidth -= 64;
            MinHeight -= 64;
        }

        /// <summary>
        /// m_Repository starts at -1, so this is false until it holds 1, the code DestroyComparator
        /// returns when the window is below its threshold.
        /// </summary>
        public bool IsShortView => m_Repository == 1;

        /// <summary>
        /// Builds an HTML summary of what was printed, grouped by file type, and prints it as an
        /// extra page. It returns RC.Done without printing when both flags checked below are false.
        /// The value list is changed in place: a one-page entry for the report is appended and
        /// stays only if printing returns RC.Done.
        /// </summary>
        private RC VisitComparator(List<StatisticPrnItem> value)
        {
            OnPropertyChanged("SBInfo_Status");

            RC ret = RC.Unknown;
            // One of two embedded templates is chosen by m_ItemComparator. When that flag is true,
            // the page is printed whatever PrintReportPage says.
            string resname = m_Object.m_ItemComparator ?
                "PrintConductor.Resources.PageTemplates.reportpage_free_template.html" :
                "PrintConductor.Resources.PageTemplates.reportpage_commerc_template.html";

            if (!m_Object.m_ItemComparator && !m_Object.PrintReportPage)
                return RC.Done;

            // Declared outside the try so the finally block restores settings only when
            // SetSettingsForReportPage has actually swapped them.
            IniFile optionsIni = null;
            try
            {
                string text = Func.GetResourceDataAsString(resname);
                if (text.IsNullOrEmpty())
                {
                    config.Error("Can't extract resource " + resname);
                    return RC.Error;
                }

                // The watcher is seeded with the localized summary sentence and an empty row
                // buffer. Each table row below is appended with the ChangeList(PrepareList() +
                // row) pattern.
                var upatcher = new UtilsWatcher();
                upatcher.EnableList(string.Format(T._("{0} {1}.{2} has already helped you print {3} documents in total since you installed it. We at {4} hope that it saves your time and makes your life a bit easier."), "Print Conductor", 11, 0, m_Facade.m_ComparatorModel, "zenbeZo SIA"));
                upatcher.ChangeList("");

                var repPath = LongPath.Combine(m_Object.TempFolderPath, "report.html");
                // The report counts itself as a one-page Script entry, so the totals include it.
                // Because it is the last item, the failure path can drop it with RemoveAt(Count -
                // 1).
                value.Add(new StatisticPrnItem { filepath = repPath, srcf = FileType.Script, printedPages = 1 });

                // Groups entries per FileType, with Item1 as the document count and Item2 as the
                // summed pages. For example, two PDFs of 3 and 5 pages plus the report give PDF
                // (2, 8) and Script (1, 1).
                Dictionary<FileType, Tuple<int, int>> docs = new Dictionary<FileType, Tuple<int, int>>();
                foreach (var s in value)
                {
                    int nr = 1;
                    int prp = s.printedPages;
                    if (docs.ContainsKey(s.srcf))
                    {
                        nr += docs[s.srcf].Item1;
                        prp += docs[s.srcf].Item2;
                    }
                    docs[s.srcf] = new Tuple<int, int>(nr, prp);
                }

                // tt and ts accumulate total documents and pages across all types. bt counts the
                // types visited so far.
                int tt = 0;
                int ts = 0;
                int bt = 0;
                foreach (var kv in docs)
                {
                    // At most 32 type rows are written, and the 33rd type produces a single "..."
                    // row. Every type, including those past the limit, is still added to the
                    // totals.
                    if (bt < 32)
                    {
                        var fd = m_Object.fileInfo.GetFileDescrByType(kv.Key);

                        // A type with no file description is shown as "?". The page count is
                        // formatted through ReflectModel.
                        upatcher.ChangeList(upatcher.PrepareList() + string.Format("<tr><td>{0}</td><td align=\"right\">{1} ({2})</td></tr>",
                            fd?.name ?? "?", kv.Value.Item1, ReflectModel(kv.Value.Item2)));
                    }
                    else if (bt == 32)
                    {
                        upatcher.ChangeList(upatcher.PrepareList() + "<tr><td>...</td><td align=\"right\"></td></tr>");
                    }

                    tt += kv.Value.Item1;
                    ts += kv.Value.Item2;
                    bt++;
                }

                // The report entry always counts as one, so the totals row appears only when at
                // least one other document is in the list.
                if (tt > 1)
                {
                    upatcher.ChangeList(upatcher.PrepareList() + "<tr><td>&nbsp;</td><td align=\"right\"> </td></tr>");
                    upatcher.ChangeList(upatcher.PrepareList() + "<tr><td>" + T._("Total documents printed in current session:") + "</td><td align=\"right\">" +
                        string.Format("{0} ({1})", tt, ReflectModel(ts)) + "</td></tr>");
                }

                // An empty expansion returns RC.Error before settings are swapped, so the finally
                // block restores nothing. The report entry is still removed afterwards.
                text = upatcher.Expand(text);
                if (text.IsNullOrEmpty())
                    return RC.Error;
                LongFile.WriteAllText(repPath, text, Encoding.UTF8);

                // The return value holds the settings to put back. It is taken only after the
                // report file is written.
                optionsIni = m_Object.SetSettingsForReportPage();

                var lsettings = new TaskProcessor.Communicator.Printer.PrintFileParam();
                lsettings.additionalIni = new IniFile();
                // These flags travel in an extra INI that is passed only with this print call,
                // marking it as an additional page.
                lsettings.additionalIni.SetBool("Query", "ThisIsAdditionalPage", true);
                lsettings.additionalIni.SetBool("Query", "DisableAdditionalExts", true);

                // Uses 10 on every side as the HTML page margins, stored under
                // LoadingSettings/HTML.Page of the same extra INI.
                var m = new Tp_Margins { left = 10, top = 10, right = 10, bottom = 10 };
                m.Set(lsettings.additionalIni, "LoadingSettings", "HTML.Page");

                ret = m_Object.PrintFile(new FileSource(repPath, null, -1), lsettings);
            }
            catch (Exception ex)
            {
                // ret stays RC.Unknown after an exception, so the report entry is removed below.
                config.Error(ex.ToString());
            }
            finally
            {
                // The original settings are restored even if printing threw. The executor is then
                // told to reload its settings before FlushThread runs.
                if (optionsIni != null)
                {
                    m_Object.RestoreSettings(optionsIni);
                    m_Object.refreshExecutorSettings = true;
                    FlushThread();
                }
            }
            // Any result other than Done drops the last list entry, so the statistics do not count
            // a report page that was not printed.
            if (ret != RC.Done)
                value.RemoveAt(value.Count - 1);
            return ret;
        }

        /// <summary>
        /// Restores the window placement. InitThread is called first with the stored value, and
        /// with the _SerializerComparator value if that call throws. The four numbers are read by
        /// index 0 to 3 from the one Interface/MainWindow key, with the defaults given here.
        /// </summary>
        public void RegisterComparator()
        {
            VerifyThread();
            try
            {
                InitThread(_Dispatcher.m_RoleComparator.filterComparator);
            }
            catch
            {
                InitThread(m_Facade._SerializerComparator);
            }

            double _left = (double)mapping.GetFloat("Interface", "MainWindow", 1060, 0);
            double _top = (double)mapping.GetFloat("Interface", "MainWindow", 700, 1);
            double _width = (double)mapping.GetFloat("Interface", "MainWindow", 200, 2);
            double _height = (double)mapping.GetFloat("Interface", "MainWindow", 200, 3);

            // A window saved as maximized is only centred at the saved size, and the position
            // checks are skipped.
            if (_Dispatcher.m_RoleComparator.exceptionModel == State.Maximized)
            {
                this.CenterWindow(_width, _height);
                return;
            }

            bool newCoords = true;
            // With several monitors, the saved top-left point is kept only if it lies inside some
            // monitor's bounds in device-independent units, edges included.
            if (Utils.Win32.MonitorInfo.MultiMonitorSupport)
            {
                foreach (var monitor in Utils.Win32.MonitorInfo.AllMonitors)
                {
                    var bounds = monitor.GetBoundsDIP();

                    if (_left < bounds.Left || _left > bounds.Right)
                        continue;
                    if (_top < bounds.Top || _top > bounds.Bottom)
                        continue;

                    newCoords = false;
                    break;
                }
            }
            else
            {
                // With one monitor, either coordinate being on screen keeps the saved position.
                // For example, left -50 with top 100 is kept.
                if ((_left >= 0 && _left < SystemParameters.PrimaryScreenWidth) ||
                    (_top >= 0 && _top < SystemParameters.PrimaryScreenHeight))
                    newCoords = false;
            }

            // A point that matches no monitor falls back to centring at the saved size.
            if (newCoords)
            {
                this.CenterWindow(_width, _height);
            }
            else
            {
                Left = _left;
                Top = _top;
                Width = _width;
                Height = _height;
            }
        }

        /// <summary>
        /// Reloads the file list saved by LoginComparator, only when the option is on and the file
        /// exists. The out count is not used.
        /// </summary>
        public void NewComparator()
        {
            if (m_Facade.mapperComparator)
            {
                string    temp = mapping.FolderPath + "\\last.flist";

                if (temp.FileExists())
                {
                    int xd;
                    PatchContainer(temp, false, out xd);
                }
            }
        }

        /// <summary>
        /// Saves a non-empty file list for NewComparator to reload. An empty list deletes the file,
        /// so an old list does not come back on the next start. It then stores the UpdateThread
        /// value that RegisterComparator passes to InitThread, and saves the settings.
        /// </summary>
        public void LoginComparator()
        {
            if (m_Facade.mapperComparator)
            {
                string    temp = mapping.FolderPath + "\\last.flist";
                if (FileList.Count > 0)
                    ReflectContainer(temp);
                else
                    temp.DeleteFile();
            }

            m_Facade.filterComparator = UpdateThread();
            mapping.Save();
        }

        #region ListView custom QuickSort

        private Dictionary<string, Tuple<GridViewColumn, double>> authentication = new Dictionary<string, Tuple<GridViewColumn, double>>();

        // ListView header event
        private void RateComparator(GridViewColumnHeader param, bool setvis, bool loadcomp)
        {
            if (param.Role != GridViewColumnHeaderRole.Normal)
                return;
            var srctag = param.Tag as Utils.Controls.GridViewColumnTagData;
            if (srctag == null)
                return;

            var sortca = Utils.Controls.GridViewHelper.GetCurrentSortingColumns(FileList_view.View as GridView);

            if (!sortca.IsNullOrEmpty())
            {
                int idx = sortca.IndexOf(param);
                if (idx != -1)
                {
                    if (!loadcomp)
                    {
                        // The toggle turns Ascending into descending, and Descending or unset into
                        // ascending.
                        setvis = srctag.Direction != ListSortDirection.Ascending;
                    }

                    // The number on the arrow is 0 when this is the only sorted column; otherwise
                    // it is the header's position plus one.
                    PopComparator(param, (sortca.Count <= 1) ? 0 : idx + 1, setvis);
                }
                else
                {
                    OrderComparator(sortca, param, setvis);
                }
            }
            else
            {
                InvokeComparator(param, setvis);
            }

            FillComparator();
            // FillComparator must run first, so the old sort descriptions and custom sort are gone
            // before the new sort is attached.
            ResetComparator(srctag.Uid, setvis);
        }


        private StubModel m_Val = (StubModel)(-1);
        private ObservableCollection<FactoryModel> _Process = new ObservableCollection<FactoryModel>();

        internal ThreadComparator activation = new ThreadComparator("Print Conductor", 11, 0, (Application.Current as RequestModelVisitor).templateComparator.IncludeAuthentication());

        internal RequestModelVisitor _Dispatcher = Application.Current as RequestModelVisitor;

        private readonly Dictionary<string, byte[]> _Ref = new Dictionary<string, byte[]>();

        private string advisor = "";

        /// <summary>
        /// Click handler for list view headers. The "#" column restores a reversed base order and
        /// clears every header's sort state. With param set and Ctrl held, the clicked column is
        /// added to, or toggled within, a multi-column sort. Otherwise it becomes the only sorted
        /// column.
        /// </summary>
        private void CheckComparator(object sender, RoutedEventArgs e)
        {
            GridViewColumnHeader predicate = e.OriginalSource as GridViewColumnHeader;
            if (predicate == null || predicate.Role != GridViewColumnHeaderRole.Normal)
                return;

            var o = predicate.Tag as Utils.Controls.GridViewColumnTagData;
            if (o == null)
                return;

            // ListComparator runs before the headers are cleared. Both reset header state, so the
            // view ends up unsorted.
            if (o.Uid == "#")
            {
                ListComparator();
                StopComparator(null, null);
                return;
            }

            var sortca = Utils.Controls.GridViewHelper.GetCurrentSortingColumns(FileList_view.View as GridView);

            bool ascending = true;
            // if the event caller column is already in sort-list we need to know whether the sorting direction has changed
            // if changed we need reset this list before sorting

            int idx;

            if (param && Keyboard.Modifiers == ModifierKeys.Control)
            {
                if (!sortca.IsNullOrEmpty())
                {
                    if ((idx = sortca.IndexOf(predicate)) != -1)
                    {
                        //set/insert new columns in list
                        ascending = o.Direction != ListSortDirection.Ascending;
                        // An already sorted column keeps its sortIndex and position number; only
                        // its direction and arrow change.
                        PopComparator(predicate, (sortca.Count <= 1) ? 0 : idx + 1, ascending);
                    }
                    else
                    {
                        // A new column is always added ascending and numbered after the existing
                        // ones.
                        OrderComparator(sortca, predicate, ascending);
                    }
                }
                else OrderComparator(sortca, predicate, ascending);
            }
            else
            {
                if (!sortca.IsNullOrEmpty())
                {
                    //get direction-state
                    if (sortca.Contains(predicate))
                    {
                        // Clicking the only sorted column toggles it. Name ascending becomes
                        // descending on the next click, and ascending again on the click after
                        // that, because Descending leaves ascending at true.
                        if (o.Direction == ListSortDirection.Ascending)
                        {
                            ascending = false;
                        }

                        // Every other header is cleared and this one keeps its tag data until
                        // InvokeComparator overwrites it.
                        StopComparator(sortca, predicate); //this column is already sorted.
                    }
                    else
                    {
                        StopComparator(sortca, null);
                    }
                }

                // Single-column sorting always sets sortIndex 1 and draws the arrow without a
                // number.
                InvokeComparator(predicate, ascending);
            }

            FillComparator();
            ResetComparator(o.Uid, ascending);
        }

        //reset current columns sorting preferences
        private void StopComparator(List<GridViewColumnHeader> task, GridViewColumnHeader ord)
        {
            // A null list means the headers currently sorted in the view. A null ord clears all of
            // them.
            if (task == null)
                task = Utils.Controls.GridViewHelper.GetCurrentSortingColumns(FileList_view.View as GridView);

            foreach (GridViewColumnHeader header in task)
            {
                if (header != ord)
                {
                    InstantiateComparator(header);
                }
            }
        }

        //reset sorting state of current column
        private void InstantiateComparator(GridViewColumnHeader param)
        {
            //reset header sorting symbols
            Image asset = param.Template.FindName("Arrow", param) as Image;
            // The reset happens only when the header template has an image named Arrow and the Tag
            // holds sort data. Direction becomes null, sortIndex 0, and the arrow is hidden
            // without being removed.
            if (asset != null)
            {
                Utils.Controls.GridViewColumnTagData o = param.Tag as Utils.Controls.GridViewColumnTagData;
                if (o != null)
                {
                    o.Direction = null;
                    o.sortIndex = 0;
                    asset.Visibility = System.Windows.Visibility.Hidden;
                }
            }
        }

        /// <summary>
        /// get or insert new column, check sort direction
        /// </summary>
        private void PopComparator(GridViewColumnHeader param, int connection_X, bool checktemplate)
        {
            // get source
            Image asset = param.Template.FindName("Arrow", param) as Image;
            // Changes direction and the drawn number only. sortIndex is left as it was, so the
            // column keeps its order among the sorted columns.
            if (asset != null)
            {
                Utils.Controls.GridViewColumnTagData o = param.Tag as Utils.Controls.GridViewColumnTagData;
                if (o != null)
                {
                    o.Direction = checktemplate ? ListSortDirection.Ascending : ListSortDirection.Descending;

#pragma warning disable 612, 618
                    CollectComparator(asset, connection_X, checktemplate);
#pragma warning restore 612, 618

                    asset.Visibility = System.Windows.Visibility.Visible;
                }
            }
        }


        private void OrderComparator(List<GridViewColumnHeader> key, GridViewColumnHeader cont, bool ishelper)
        {
            // _cnt is the number of already sorted columns, and 0 when the list is null.
            int _cnt = key?.Count ?? 0;
            Image asset;
            Utils.Controls.GridViewColumnTagData o;

            // When exactly one column is sorted, its unnumbered arrow is redrawn with number 1 in
            // its current direction, because it is about to become the first of two.
            if (_cnt == 1)
            {
                // get source
                asset = key[0].Template.FindName("Arrow", key[0]) as Image;
                if (asset != null)
                {
                    o = key[0].Tag as Utils.Controls.GridViewColumnTagData;
                    if (o != null)
                    {
                        // set direction

#pragma warning disable 612, 618
                        CollectComparator(asset, _cnt, (o.Direction == ListSortDirection.Ascending));
#pragma warning restore 612, 618
                    }
                }
            }
            
            // get new source
            asset = cont.Template.FindName("Arrow", cont) as Image;
            // The new header gets the next index. With one column already sorted it gets sortIndex
            // 2 and arrow "2". With none sorted it gets sortIndex 1 and an arrow without a number,
            // because 0 is passed.
            if (asset != null)
            {
                o = cont.Tag as Utils.Controls.GridViewColumnTagData;
                if (o != null)
                {
                    // sort index seed
                    _cnt++;

                    // sort index
                    o.sortIndex = _cnt;

                    // set direction
                    o.Direction = ishelper ? ListSortDirection.Ascending : ListSortDirection.Descending;

#pragma warning disable 612, 618
                    CollectComparator(asset, (_cnt <= 1) ? 0 : _cnt, ishelper);
#pragma warning restore 612, 618

                    // display
                    asset.Visibility = System.Windows.Visibility.Visible;
                }
            }
        }

        
        /// <summary>
        /// Replaces the arrow image with one from the helper for the given direction and number,
        /// and resizes the Image to the dimensions the helper reports. Callers pass 0 when only a
        /// single column is sorted.
        /// </summary>
        private static void CollectComparator(Image asset, int ord_max, bool hascontrol)
        {
            double _width;
            double _height;
            asset.Source = Utils.Controls.GridViewHelper.GetUpDownArrowWithSortColumnNumber(hascontrol, ord_max, out _width, out _height);
            asset.Width = _width;
            asset.Height = _height;
        }

        
        /// <summary>
        /// Makes the header the single sort column, with sortIndex 1 and an unnumbered arrow. It
        /// does not clear other headers; callers do that first.
        /// </summary>
        private void InvokeComparator(GridViewColumnHeader spec, bool issecond)
        {
            // get source
            Image asset = spec.Template.FindName("Arrow", spec) as Image;
            if (asset != null)
            {
                Utils.Controls.GridViewColumnTagData o = spec.Tag as Utils.Controls.GridViewColumnTagData;
                if (o != null)
                {
                    // set direction
                    o.Direction = issecond ? ListSortDirection.Ascending : ListSortDirection.Descending;
                    // sort index
                    o.sortIndex = 1;

#pragma warning disable 612, 618
                    CollectComparator(asset, 0, issecond);
#pragma warning restore 612, 618

                    asset.Visibility = System.Windows.Visibility.Visible;
                }
            }
        }


        /// <summary>
        /// Clears both sort mechanisms, because ResetComparator may use either SortDescriptions or
        /// a CustomSort on the default collection view.
        /// </summary>
        private void FillComparator()
        {
            FileList_view.Items.SortDescriptions.Clear();

            ListCollectionView _CollectionView = CollectionViewSource.GetDefaultView(FileList_view.ItemsSource) as ListCollectionView;
            if (_CollectionView?.CustomSort != null)
                _CollectionView.CustomSort = null;
        }


        /// <summary>
        /// Each pass moves the last item to index i, which reverses the collection. For example,
        /// [A,B,C] becomes [C,A,B], then [C,B,A], and the last pass changes nothing.
        /// </summary>
        private void ListComparator()
        {
            // clear sort data
            FillComparator();
            for (int i = 0; i < FileList.Count; i++)
            {
                FileList.Move(FileList.Count - 1, i);
            }
            FileList_view.Items.Refresh();
        }
        #endregion


        #region ListView actions

        // Deep copy for button load or login click
        internal void SetupComparator()
        {
            // Copies the items in their displayed, sorted order into a new collection that
            // replaces FileList, so that order becomes the list's own order. It then clears every
            // header's sort state and the view's sort. A null column list leaves everything
            // unchanged.
            var columns = Utils.Controls.GridViewHelper.GetCurrentSortingColumns(FileList_view.View as GridView);

            if (columns == null)
                return;

            var _Factory = new ObservableUniqueCollection<AccountContainer>(new ListenerModelVisitor());

            // UniqueContent is set before the Add loop, so the copy is filled under the same value
            // the current list uses.
            _Factory.UniqueContent = FileList.UniqueContent;

            foreach (var task_obj in FileList_view.Items)
                _Factory.Add(task_obj as AccountContainer);

            foreach (var col in columns)
            {
                InstantiateComparator(col);
            }

            FillComparator();

            // The view is detached before the old collection is cleared, so it does not react to
            // the items being removed, and is then bound to the new collection.
            FileList_view.DataContext = null;
            FileList.Clear();
            FileList = _Factory;
            FileList_view.DataContext = FileList;
            FileList_view.ItemsSource = FileList;
        }

        /// <summary>
        /// True when the view has any sorted column.
        /// </summary>
        private bool ManageComparator()
        {
            return Utils.Controls.GridViewHelper.IsListSorted(FileList_view.View as GridView, null);
        }

        // attach sorting to list
        private void ResetComparator(string instance, bool iscaller)
        {
            // sorting direction
            ListSortDirection direction = iscaller ? ListSortDirection.Ascending : ListSortDirection.Descending;

            if (param)
            {
                // customized sort
                var _CollectionView = CollectionViewSource.GetDefaultView(FileList_view.ItemsSource) as ListCollectionView;
                if (_CollectionView != null)
                {
                    var sortca = Utils.Controls.GridViewHelper.GetCurrentSortingColumns(FileList_view.View as GridView);
                    _CollectionView.CustomSort = new ConfigurationWatcher(sortca);
                }
            }
            else
            {
                // default sort
                switch (instance)
                {
                    case "Name":
                    case "Date":
                    case "Size":
                    case "Path":
                    case "Pages":
                    case "Color":
                    case "Status":
                    case "Duplex":
                    case "Copies":
                    case "PaperSize":
                    case "PageRange":
                    case "ScaleMode":
                    case "CustomText":
                    case "PaperSource":
                    case "Orientation":
                    case "Attachments":
                    case "MailDeliveryTime":
                        ListCollectionView _CollectionViewC = CollectionViewSource.GetDefaultView(FileList_view.ItemsSource) as ListCollectionView;
                        if (_CollectionViewC != null)
                        {
                            _CollectionViewC.CustomSort = new ValWatcher(instance, direction);
                        }
                        break;
                    default:
                        if (instance != null &&
                            (instance.StartsWith("CustomText(") ||
                            instance.StartsWith("CustomInfo("))
                            )
                        {
                            ListCollectionView _CollectionViewE = CollectionViewSource.GetDefaultView(FileList_view.ItemsSource) as ListCollectionView;
                            if (_CollectionViewE != null)
                            {
                                _CollectionViewE.CustomSort = new ValWatcher(instance, direction);
                            }
                        }
                        else
                        {
                            FileList_view.Items.SortDescriptions.Add(new SortDescription(instance, direction));
                        }

                        break;
                }
            }
        }

        // List items comparer
        private static int InterruptComparator(string first, AccountContainer counter, AccountContainer role, bool doord2)
        {
            int ret = 0; ;
            switch (first)
            {
                case "Name":
                    ret = Utils.NativeMethods.StrCmpLogicalW(counter.Name, role.Name);
                    break;
                case "Path":
                    ret = Utils.NativeMethods.StrCmpLogicalW(counter.Path, role.Path);
                    if (ret == 0 && doord2)
                        ret = Utils.NativeMethods.StrCmpLogicalW(counter.Name, role.Name);
                    break;
                case "Size":
                    ret = counter._StubContainer < role._StubContainer ? -1 : (counter._StubContainer > role._StubContainer ? 1: 0);
                    break;
                case "Type":
                    ret = string.Compare(counter.Type, role.Type, StringComparison.InvariantCultureIgnoreCase);
                    break;
                case "Date":
                    ret = DateTime.Compare(counter.Date, role.Date);
                    break;
                case "Pages":
                    // Pages, Status, Copies and Attachments compare by subtracting, so only the
                    // sign of ret matters to callers.
                    ret = counter.methodContainer - role.methodContainer;
                    break;
                case "Color":
                    ret = string.Compare(counter.ItemColorMode_Display, role.ItemColorMode_Display, StringComparison.InvariantCultureIgnoreCase);
                    break;
                case "Status":
                    ret = (int)counter.m_InfoContainer - (int)role.m_InfoContainer;
                    break;
                case "Duplex":
                    ret = string.Compare(counter.ItemDuplexMode_Display, role.ItemDuplexMode_Display, StringComparison.InvariantCultureIgnoreCase);
                    break;
                case "Copies":
                    ret = counter.DefineAlgo() - role.DefineAlgo();
                    break;
                case "PaperSize":
                    ret = string.Compare(counter.ItemPaperSize_Display, role.ItemPaperSize_Display, StringComparison.InvariantCultureIgnoreCase);
                    break;
                case "PageRange":
                    ret = string.Compare(counter.MapAlgo(), role.MapAlgo(), StringComparison.InvariantCultureIgnoreCase);
                    break;
                case "PagesCollage":
                    ret = string.Compare(counter.PagesCollage_Display, role.PagesCollage_Display, StringComparison.InvariantCultureIgnoreCase);
                    break;
                case "ScaleMode":
                    ret = string.Compare(counter.ItemScaleMode_Display, role.ItemScaleMode_Display, StringComparison.InvariantCultureIgnoreCase);
                    break;
                case "CustomText":
                    // CustomText and the numbered custom columns use the default culture-aware,
                    // case-sensitive compare, while the display-text columns ignore case.
                    ret = string.Compare(counter.ItemCustomText, role.ItemCustomText);
                    break;
                case "PaperSource":
                    ret = string.Compare(counter.ItemPaperSource_Display, role.ItemPaperSource_Display, StringComparison.InvariantCultureIgnoreCase);
                    break;
                case "Orientation":
                    ret = string.Compare(counter.ItemOrientation_Display, role.ItemOrientation_Display, StringComparison.InvariantCultureIgnoreCase);
                    break;
                case "PrinterProfile":
                    ret = string.Compare(counter.PrinterProfile_Display, role.PrinterProfile_Display, StringComparison.InvariantCultureIgnoreCase);
                    break;
                case "Attachments":
                    ret = counter.m_BroadcasterContainer - role.m_BroadcasterContainer;
                    break;
                case "MailDeliveryTime":
                    ret = DateTime.Compare(counter.systemContainer, role.systemContainer);
                    break;
                default:
                    if (first != null)
                    {
                        int _j;

                        // The column number is the text between the prefix and ")". For example,
                        // "CustomText(3)" yields 3 and compares InsertException(3) of both items.
                        if (first.StartsWith("CustomText(") &&
                            int.TryParse(first.TrimStart("CustomText(", true, StringComparison.OrdinalIgnoreCase).TrimEnd(")", true, StringComparison.OrdinalIgnoreCase), out _j))
                        {
                            ret = string.Compare(counter.InsertException(_j), role.InsertException(_j));
                        }
                        else
                            if (first.StartsWith("CustomInfo(") &&
                            int.TryParse(first.TrimStart("CustomInfo(", true, StringComparison.OrdinalIgnoreCase).TrimEnd(")", true, StringComparison.OrdinalIgnoreCase), out _j))
                        {
                            ret = string.Compare(counter.ResolveException(_j), role.ResolveException(_j));
                        }
                    }
                    break;
            }

            return ret;
        }
        #endregion


        #region Token event handling

        private object m_Printer = new object();

        /// <summary>
        /// True enables multi-column sorting: Ctrl-clicks in CheckComparator, and the
        /// ConfigurationWatcher branch in ResetComparator.
        /// </summary>
        private bool param = true;

        #endregion


		#region Interface orientation
		/// <summary>
		/// Starts at -1, the same code DestroyComparator returns before the window has a width.
		/// </summary>
		private int m_Repository = -1;
		
		/// <summary>
		/// Classifies the window size. It returns -1 when Width is still NaN, 0 when the window is
		/// at least the threshold (MinWidth and MinHeight plus 64), and 1 when smaller. A maximized
		/// window is judged by the full primary screen size. For example, with a threshold of 800
		/// and a width of 780, it returns 1.
		/// </summary>
		private int DestroyComparator()
		{
            if (double.IsNaN(this.Width))
                return -1;

            double _MinWidth = MinWidth + 64;
            double _MinHeight = MinHeight + 64;
			
			if (WindowState == WindowState.Maximized)
			{
				if (SystemParameters.FullPrimaryScreenWidth >= _MinWidth &&
					SystemParameters.FullPrimaryScreenHeight >= _MinHeight)
				{
					return 0;
				}
				else
				{
					return 1;
				}
			}
			else
			{
                if (Width >= _MinWidth && Height >= _MinHeight)
				{
					return 0;
				}
				else
				{
					return 1;
				}
			}
		}
        #endregion
    }
}
