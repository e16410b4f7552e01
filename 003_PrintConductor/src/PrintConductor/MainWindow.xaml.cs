using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Reflection;
using System.Diagnostics;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using TaskProcessor;
using System.ComponentModel;
using System.Windows.Documents;
using static TaskProcessor.Communicator.Printer;
using Utils;

#if DEBUG
[assembly: AssemblyVersion("7.0.*")]
#else
[assembly: AssemblyVersion("7.0.*")]
#endif

namespace PrintConductor
{
    public partial class MainWindow : Window, INotifyPropertyChanged
    {
        #region statics
        #region constants

        private string ConsoleColumnsSetting = null;
        private Dictionary<string, Tuple<GridViewColumn, double>> AllColumns = new Dictionary<string, Tuple<GridViewColumn, double>>();
        private List<MainWindow.DragAdorner> dragAdorners;
        private Point dragStartPoint;
        private List<DragDropHelper.DragItem> draggedItems;
        private AdornerLayer adornerLayer;
        private bool isDragging;
        private int queuedItemIndex;
        internal Licensing.ActivationInfo activation = new Licensing.ActivationInfo("PrintConductor", 7, 0, true);
        private DateTime lastActivityTime;
        private bool isClosing;
        internal App app = System.Windows.Application.Current as App;
        internal ObservableUniqueCollection<FileEntry> files = new ObservableUniqueCollection<FileEntry>(new FEcmprByPath());
        private System.Windows.Threading.DispatcherTimer refreshTimer;
        private int timerTicks;
        internal bool startPrinting;
        internal bool exitAfterPrinting;
        internal bool silentMode;
        internal bool printAfterAdd;
        public bool removePrintedItemsFromTheList;
        internal bool includeSubfolders;
        internal bool printFolderCoverPages;
        internal bool printCoverPage;
        internal bool sortFiles;
        internal string listFilePath;
        internal List<string> commandLineFiles;
        internal string printerName;
        public List<string> skipFilesMask = new List<string>();
        private volatile MainWindow.GlobalStatus globalStatus = GlobalStatus.Idle;
        private string MailPrintLogFilename;
        private string logFilePath;
        private string settingsFilePath;
        private string lastFolder;
        private string lastListFile;
        private string windowTitle;
        private int printedCount;
        internal TaskProcPrinter printProcessor = new TaskProcPrinter();
        private byte[] savedDevMode;
        internal LogEx log = new LogEx();
        internal IniSettings settings = new IniSettings(!(System.Windows.Application.Current as App).installHelper.IsWritePerUserRS);
        internal bool isPrinting;
        internal bool cancelRequested;
        private string currentFilePath;
        private bool mergeOutput;
        private List<Tuple<string, Utils.FileType, int>> printedFiles;
        private List<Tuple<string, Utils.ERetcode>> printResults;
        private GridViewColumnHeader lastSortHeader;
        private int selectedIndex;

        // State the other pieces use under the names they were written with.
        private PropertyChangedEventHandler propertyChangedHandler;
        private int printingItemIndex;                 // item being printed; -1 done, -2 done with errors, -3 cancelled
        private int globalCounterOk;                 // GlobalCounterOk
        private DateTime checkNewVerDate;            // CheckNewVerDate
        private string customFileTypesFilter, startStopBtnProperty, addDocumentsFolder, addFoldersFolder, loadFileListFolder, saveFileListFolder;
        private bool rememberFileList = true;         // remember the list for the next start
        private bool askToRememberFileList = true;         // ask about it on close
        private int currentView = -1;            // view: -1 unknown, 0 full, 1 short
        private string openFileFilter;              // open-file filter, built once
        private List<MainWindow.FeaturedProduct> featuredProducts;
        private int featuredProductIndex;                 // featured product shown
        private bool loadingPanelRequested;                // loading panel requested
        private bool deleteRemovedFiles;                // delete the files of removed entries
        private string attachmentsFolder = @"%TEMP%\/\Attachments";   // dropped mail attachments
        private bool dragLeftList;                // drag left the list
        private MainWindow.DragState dragState;
        private bool ignoreEmlLock;                // first file of a run: ignore the eml lock
        private List<string> confsList = new List<string>();
        private string chosenConf;              // configuration chosen in BuildConfsLst
        internal bool showPrintEstimationDialog;               // show the estimation before a run (IniSettings: [Interface] ShowPrintEstimationDialog)
        private bool showStatisticsAfterRun = true;         // show the statistics after a good run
        private bool separateColorCounts;
        internal bool checkForNewVersions, SkipMissingFiles, SkipPasswordProtectedFiles;
        internal bool newestPrinter, safePrintModeEnabled, privacyMode, enableProxy, restartOnError, restartFaultlessSession, forceWatchDirs;
        internal StartWhen toggleStartOnSystemBootState;
        internal string reportServer;
        internal LogSummary sendPagesReport;
        const string last_session_list_name = "last.flist";

        private string ColumnsOrder
        {
            get
            {
                var gridView = FileList.View as GridView;

                if (AllColumns.IsEmpty())
                    foreach (var c in gridView.Columns)
                        AllColumns[(c.Header as GridViewColumnHeader).Tag as string] = new Tuple<GridViewColumn, double>(c, c.Width);

                var res = "";
                foreach (var c in gridView.Columns)
                {
                    res += ((c.Header as GridViewColumnHeader).Tag as string) + "=" + c.Width.ToString(CultureInfo.InvariantCulture);
                    if (c != gridView.Columns.Last())
                        res += ",";
                }

                return res;
            }
            set
            {
                if (value.IsNullOrEmpty())
                    return;

                var gridView = FileList.View as GridView;
                gridView.Columns.Clear();
                foreach (var line in value.Split(','))
                {
                    var parts = line.Split('=');
                    double width;
                    if (parts.Length == 2 && double.TryParse(parts[1], NumberStyles.Float, CultureInfo.InvariantCulture, out width) && AllColumns.ContainsKey(parts[0]))
                    {
                        AllColumns[parts[0]].Item1.Width = width;
                        gridView.Columns.Add(AllColumns[parts[0]].Item1);
                    }
                }
            }
        }
        #endregion
        #endregion


        #region column visibility properties
        public bool IsDateColumnVisible
        {
            get { return IsColumnVisible("Date"); }
            set
            {
                if (value != IsColumnVisible("Date"))
                    FlipColumnVisibility("Date");
            }
        }

        public bool IsTypeColumnVisible
        {
            get { return IsColumnVisible("Type"); }
            set
            {
                if (value != IsColumnVisible("Type"))
                    FlipColumnVisibility("Type");
            }
        }

        public bool IsSizeColumnVisible
        {
            get { return IsColumnVisible("Size"); }
            set
            {
                if (value != IsColumnVisible("Size"))
                    FlipColumnVisibility("Size");
            }
        }

        public bool IsPathColumnVisible
        {
            get { return IsColumnVisible("Path"); }
            set
            {
                if (value != IsColumnVisible("Path"))
                    FlipColumnVisibility("Path");
            }
        }

        public bool IsPagesColumnVisible
        {
            get { return IsColumnVisible("Pages"); }
            set
            {
                if (value != IsColumnVisible("Pages"))
                    FlipColumnVisibility("Pages");
            }
        }

        public bool IsMailDeliveryTimeVisible
        {
            get { return IsColumnVisible("MailDeliveryTime"); }
            set
            {
                if (value != IsColumnVisible("MailDeliveryTime"))
                    FlipColumnVisibility("MailDeliveryTime");
            }
        }

        public bool IsCopiesColumnVisible
        {
            get { return IsColumnVisible("Copies"); }
            set
            {
                if (value != IsColumnVisible("Copies"))
                    FlipColumnVisibility("Copies");
            }
        }

        public bool IsPageRangeColumnVisible
        {
            get { return IsColumnVisible("PageRange"); }
            set
            {
                if (value != IsColumnVisible("PageRange"))
                    FlipColumnVisibility("PageRange");
            }
        }

        public bool IsPaperSourceColumnVisible
        {
            get { return IsColumnVisible("PaperSource"); }
            set
            {
                if (value != IsColumnVisible("PaperSource"))
                    FlipColumnVisibility("PaperSource");
            }
        }

        public bool IsPaperSizeColumnVisible
        {
            get { return IsColumnVisible("PaperSize"); }
            set
            {
                if (value != IsColumnVisible("PaperSize"))
                    FlipColumnVisibility("PaperSize");
            }
        }

        public bool IsDuplexColumnVisible
        {
            get { return IsColumnVisible("Duplex"); }
            set
            {
                if (value != IsColumnVisible("Duplex"))
                    FlipColumnVisibility("Duplex");
            }
        }

        public bool IsOrientationColumnVisible
        {
            get { return IsColumnVisible("Orientation"); }
            set
            {
                if (value != IsColumnVisible("Orientation"))
                    FlipColumnVisibility("Orientation");
            }
        }

        public bool IsColorColumnVisible
        {
            get { return IsColumnVisible("Color"); }
            set
            {
                if (value != IsColumnVisible("Color"))
                    FlipColumnVisibility("Color");
            }
        }

        public bool IsCustomTextColumnVisible
        {
            get { return IsColumnVisible("CustomText"); }
            set
            {
                if (value != IsColumnVisible("CustomText"))
                    FlipColumnVisibility("CustomText");
            }
        }
        #endregion


        #region private functions

        #region general columns methods
        bool IsColumnVisible(string columnName)
        {
            if (!IsInitialized)
                return false;

            var gridView = FileList.View as GridView;
            if (gridView == null)
                return false;

            return gridView.Columns.Any(c => (c.Header as GridViewColumnHeader).Tag as string == columnName);
        }
        void FlipColumnVisibility(string columnName)
        {
            if (!AllColumns.ContainsKey(columnName))
                return;

            var gridView = FileList.View as GridView;
            if (IsColumnVisible(columnName))
            {
                var col = gridView.Columns.First(c => (c.Header as GridViewColumnHeader).Tag as string == columnName);
                gridView.Columns.Remove(col);
            }
            else
            {
                AllColumns[columnName].Item1.Width = AllColumns[columnName].Item2;
                gridView.Columns.Add(AllColumns[columnName].Item1);
            }
            OnPropertyChanged("Is" + columnName + "ColumnVisible");
        }

        private void ResetColumns_Click(object sender, RoutedEventArgs e)
        {
            ColumnsOrder = ConsoleColumnsSetting;
            OnPropertyChanged("IsDateColumnVisible");
            OnPropertyChanged("IsTypeColumnVisible");
            OnPropertyChanged("IsSizeColumnVisible");
            OnPropertyChanged("IsPathColumnVisible");
            IsMailDeliveryTimeVisible = false;
            OnPropertyChanged("IsMailDeliveryTimeVisible");
            IsPagesColumnVisible = false;
            OnPropertyChanged("IsPagesColumnVisible");
            OnPropertyChanged("IsCopiesColumnVisible");
            OnPropertyChanged("IsPageRangeColumnVisible");
            OnPropertyChanged("IsPaperSourceColumnVisible");
            OnPropertyChanged("IsPaperSizeColumnVisible");
            OnPropertyChanged("IsDuplexColumnVisible");
            OnPropertyChanged("IsOrientationColumnVisible");
            OnPropertyChanged("IsColorColumnVisible");
            IsCustomTextColumnVisible = false;
            OnPropertyChanged("IsCustomTextColumnVisible");
        }
        #endregion

        private Utils.ERetcode GetCoverPageContent(out string content)
        {
            content = null;
            Utils.ERetcode rv = Utils.ERetcode.rc_UndefinedError;
            try
            {
                // Find template and replace specific macros
                var templatePath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
                    + Path.DirectorySeparatorChar
                    + App.RELATIVE_TEMPLATES_FOLDERS_PATH
                    + Path.DirectorySeparatorChar
                    + printProcessor.CoverPageTemplate + ".html";
                var template = File.ReadAllText(templatePath);

                if (template.IsNullOrEmpty())
                {
                    log.Error("Failed to read cover page template: " + templatePath + Environment.NewLine);
                    return Utils.ERetcode.rc_BadData;
                }

                template = (new MacrosWrapper
                {
                    AdditionalMacroshandler = (String filePath, String val) =>
                    {
                        if (val == "%%@PRINTDATETIME%%")
                            return DateTime.Now.ToString();
                        return null;
                    }
                }).Expand(template);
                if (template.IsNullOrEmpty())
                    return Utils.ERetcode.rc_BadData;

                content = template;
                rv = Utils.ERetcode.rc_Ok;
            }
            catch
            {
            }
            return rv;
        }

        private Utils.ERetcode PrintFolderCoverPage(FileEntry fe, List<Tuple<string, Utils.FileType, int>> printedFiles)
        {
            Utils.ERetcode rv = Utils.ERetcode.rc_UndefinedError;
            try
            {
                // Find template and replace specific macros
                var templatePath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
                    + Path.DirectorySeparatorChar
                    + App.RELATIVE_TEMPLATES_FOLDERS_PATH
                    + Path.DirectorySeparatorChar
                    + printProcessor.FolderCoverPageTemplate + ".html";
                var template = File.ReadAllText(templatePath);

                if (template.IsNullOrEmpty())
                {
                    log.Error("Failed to read cover page template: " + templatePath + Environment.NewLine);
                    return Utils.ERetcode.rc_BadData;
                }

                template = (new MacrosWrapper
                {
                    srcFilepath = fe.Fullpath,
                    AdditionalMacroshandler = (String filePath, String val) =>
                    {
                        if (val == "%%@QUEUEFILENAME%%")
                            val = Path.GetFileNameWithoutExtension(filePath);
                        else if (val == "%%@FILENAME%%")
                            val = Path.GetFileName(filePath);
                        else if (val == "%%@FILEDATETIME%%")
                            val = File.Exists(filePath) ? DateTime.FromFileTime((new FileInfo(filePath)).LastWriteTime.ToFileTime()).ToString() : "";
                        else if (val == "%%@FILESIZE%%")
                            val = File.Exists(filePath) ? Func.ByteSize2ShortString((new FileInfo(filePath)).Length) : "";
                        else if (val == "%%@PRINTDATETIME%%")
                            val = DateTime.Now.ToString();
                        else
                            return null;
                        return val;
                    }
                }).Expand(template);
                if (template.IsNullOrEmpty())
                    return Utils.ERetcode.rc_BadData;

                // Print the page
                var htmlPath = LongPath.Combine(printProcessor.TempFolderPath, fe.Name + ".html");
                LongFile.WriteAllText(htmlPath, template, Encoding.UTF8);
                var pp = printProcessor.PreparePrintRangeSetting_current();
                var printParams = new PrintFileParam()
                {
                    additionalIni = new IniFile(),
                };
                printParams.additionalIni.SetBool(
                    TaskProcessorConfiguration.SECTION__GENERAL,
                    TaskProcessorConfiguration.NAME__HTM_COMPLETE_LOAD,
                    true);
                rv = printProcessor.PrintFile(htmlPath, null, printParams);
                printProcessor.RestorePrintRangeSetting(pp);

                // Put a page to the temp
                if (rv == Utils.ERetcode.rc_Ok)
                    printedFiles.Add(new Tuple<string, Utils.FileType, int>(htmlPath, Utils.FileType.Html, 1));
            }
            catch (Exception exc)
            {
                log.Error(exc.ToString() + Environment.NewLine);
            }
            return rv;
        }

        private void Command_Executed(object sender, ExecutedRoutedEventArgs e)
        {
        }

        private void FileList_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            bool hasSelection = FileList.SelectedItems.Count > 0;
            bool singleSelection = FileList.SelectedItems.Count == 1;
            bool isFile = true;
            if (hasSelection)
            {
                var fe = FileList.SelectedItems[0] as FileEntry;
                if (fe != null && fe.ItemType != FileEntry.ListItemType.File)
                    isFile = false;
            }

            Open_mnu.IsEnabled = hasSelection & isFile;
            Print_mnu.IsEnabled = hasSelection & isFile;
            ItemSettings_mnu.IsEnabled = hasSelection & isFile;
            RemoveSelectedItems_mnu.IsEnabled = hasSelection;
            RemovePrintedItems_mnu.IsEnabled = FileList.HasItems;
            ClearList_mnu.IsEnabled = FileList.HasItems;
            Insert_mnu.IsEnabled = singleSelection;
            OpenContainingFolder_mnu.IsEnabled = singleSelection;
        }

        private void OpenFileEntry(FileEntry fe)
        {
            if (fe.ItemType != FileEntry.ListItemType.File)
                return;

            if (fe.Archive.IsNullOrEmpty())
            {
                new Process() { StartInfo = { FileName = fe.Fullpath } }.Start();
                return;
            }

            string extractedPath;
            if (Utils.Archive.ExtractFileToTemp(fe.Archive, fe.Fullpath, printProcessor.TempFolderPath, out extractedPath, printProcessor.srcPwd) == Utils.ERetcode.rc_Ok)
                new Process() { StartInfo = { FileName = extractedPath } }.Start();
        }
        #endregion
    }
}
