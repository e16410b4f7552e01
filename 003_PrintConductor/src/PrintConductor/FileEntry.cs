/*
 * Represents one row of the print queue list, either a document (a file on disk or an entry inside
 * an archive or in-memory container) or a pause marker, and exposes the values the list view binds
 * to. Page counts are worked out lazily. Reading Pages_Display on an uncounted row starts a shared
 * background worker, which asks the print processor for the count under a lock and then posts back
 * to the UI thread. There it refreshes that row and nudges the next visible uncounted one. The
 * pages field carries sentinel values that track the count's state. Per-row print settings live in
 * separateSettings, which is created on the first set; until then the Item* getters fall back to
 * the print processor's global settings (custom text falls back to empty).
 */
using System;
using System.IO;
using System.ComponentModel;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using System.Collections.Generic;
using Utils;
using System.Windows.Threading;
using Utils.Localization;

namespace PrintConductor
{
    public class FileEntry : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string propertyName)
        {
            // The handler is copied to a local first, so a subscriber removed on another thread
            // between the null check and the call can't leave a null to invoke.
            PropertyChangedEventHandler handler = this.PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        public enum ListItemType
        {
            File,
            Pause
        }
        public ListItemType ItemType
        {
            get { return itemType;  }
            set { itemType = value; }
        }
        public bool IsPause
        {
            get { return (this.ItemType == ListItemType.Pause); }
        }
        internal bool separateSettingsChanged;
        /// <summary>
        /// The file was made for this session only (a dropped mail attachment) and is deleted
        /// with the session's temporary files.
        /// </summary>
        internal bool isTemporaryInCurrentSession;
        /// <summary>
        /// Stays DateTime.MinValue unless the archive constructor got a delivery time; the display
        /// below treats MinValue as none and shows the localized queue-order text instead.
        /// </summary>
        internal DateTime mailingDeliverytime;
        public string MailDeliveryTime_Display
        {
            get { return mailingDeliverytime != DateTime.MinValue ? mailingDeliverytime.ToString("HH:mm (yyyy-MM-dd)") : T._("В порядке живой очереди", ""); }
        }

        /// <summary>
        /// Cancels a running page count: the print processor's process is force-closed, the worker
        /// is aborted and disposed, and the static field is cleared so the next Pages_Display read
        /// builds a new worker. Does nothing when no count is running.
        /// </summary>
        public static void StopPagesActivity()
        {
            if ((PagesCountBackgroundWorker?.IsBusy ?? false))
            {
                MainWindow mw = Application.Current.MainWindow as MainWindow;
                mw.printProcessor.ForceCloseProcess();
                mw.log.Warning("Обновление списка файлов прервано");
                PagesCountBackgroundWorker.Abort();
                PagesCountBackgroundWorker.Dispose();
                PagesCountBackgroundWorker = null;
            }
        }
        /// <summary>
        /// Runs on the UI thread after a count. It refreshes this row, then only the first other
        /// realized list row still at 0 pages. That row's binding re-reads Pages_Display, which
        /// starts its own count, so visible rows are counted one after another. Rows without a
        /// ListViewItem in the virtualized panel are not nudged here.
        /// </summary>
        private void OnPagesCountChanged()
        {
            OnPropertyChanged("Pages_Display");
            VirtualizingStackPanel panel = Utils.Func.FindChild(mw.FileList, x => x is VirtualizingStackPanel) as VirtualizingStackPanel;
            List<ListViewItem> a = Utils.Func.GetVisualChildren<ListViewItem>(panel);
            if (a != null)
            {
                foreach (ListViewItem q in a)
                {
                    FileEntry fe = q.Content as FileEntry;
                    if (fe != null && fe != this && fe.pages == 0)
                    {
                        fe.OnPropertyChanged("Pages_Display");
                        return;
                    }
                }
            }
        }
        /// <summary>
        /// Shared by all rows, so only one page count runs at a time.
        /// </summary>
        private static readonly object PagesCountSyncObj = new object();
        private void PagesCountBackgroundWorker_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            // The handler is attached once per count (Pages_Display), so it is taken off again here;
            // otherwise every earlier row's count would run again with each new one.
            ((AbortableBackgroundWorker)sender).DoWork -= PagesCountBackgroundWorker_DoWork;
            lock (PagesCountSyncObj)
            {
                // A count is only taken while the main window is idle; otherwise the work ends
                // without posting a refresh.
                if (mw.PcStatus != MainWindow.GlobalStatus.Idle)
                {
                    return;
                }
                int pagesCount;
                ERetcode rc = mw.printProcessor.GetPagesCount(Fullpath, Archive, out pagesCount, mw.processOptions, mw.printProcessor.srcPwd);
                // Maps the result onto the pages sentinels: the real count on success, 0 when the
                // processor is busy so the next Pages_Display read retries, and -2 (shown as a red
                // "?") for any other error, which is also logged.
                switch (rc)
                {
                    case ERetcode.rc_Ok:
                        pages = pagesCount;
                        break;

                    case ERetcode.rc_ProcessBusy:
                        pages = 0;
                        break;

                    default:
                        pages = -2;
                        mw.log.Warning("Ошибка определения количества страниц в документе: \"" + Name + "\" - " + Func.GetErrorCodeString(rc) + ".");
                        break;
                }
                // Posted rather than called, since this runs on the worker thread and
                // OnPagesCountChanged walks the visual tree of the file list.
                Application.Current.Dispatcher.BeginInvoke(new Action(OnPagesCountChanged), DispatcherPriority.Input);
            }
        }
        /// <summary>
        /// One worker serves all rows; it is created lazily and reused, and StopPagesActivity
        /// disposes and clears it.
        /// </summary>
        private static AbortableBackgroundWorker PagesCountBackgroundWorker = null;
        public string Pages_Display
        {
            get
            {
                // Starts a count only for an uncounted row, only while idle and only when no other
                // count is running. A row that loses that race stays at 0 and can be nudged later
                // by OnPagesCountChanged.
                if (pages == 0 && mw.PcStatus == MainWindow.GlobalStatus.Idle)
                {
                    if (!(PagesCountBackgroundWorker?.IsBusy ?? false))
                    {
                        // Set to -1 before starting, so further reads of this row show "..."
                        // instead of starting a second count.
                        pages = -1;
                        if (PagesCountBackgroundWorker == null)
                        {
                            PagesCountBackgroundWorker = new AbortableBackgroundWorker();
                        }
                        // The handler is bound to this row, so the one worker counts a different
                        // row on each run; the handler detaches itself in DoWork.
                        PagesCountBackgroundWorker.DoWork += PagesCountBackgroundWorker_DoWork;
                        PagesCountBackgroundWorker.RunWorkerAsync();
                    }
                }
                // Sentinels: 0 means not yet counted, -1 counting, -2 count failed, -3 pause row;
                // any other value is the count, e.g. pages 7 shows "7".
                switch (pages)
                {
                    case 0:
                        return "0";
                    case -1:
                        return "...";
                    case -2:
                        return "?";
                    case -3:
                        return "";
                    default:
                        return pages.ToString();
                }
            }
        }

        /// <summary>
        /// Pages still to print: none once the entry has been printed (or, for a pause, passed),
        /// otherwise its page count, at least one while the count is unknown. The main window's
        /// "remove printed items" drops the entries at 0.
        /// </summary>
        public int PageNum_count
        {
            // E.g. a waiting row with pages -1 or -2 gives 1, one with 12 gives 12, and a
            // completed row gives 0 whatever its count; a pause row (-3) gives 1 until passed.
            get { return status == Status.Completed ? 0 : Math.Max(pages, 1); }
        }

        public SolidColorBrush Pages_Color
        {
            // Red only for a failed count (-2).
            get { return pages == -2 ? Brushes.Red : Brushes.Black; }
        }

        /// <summary>
        /// Size in bytes; Size holds the same value formatted for display.
        /// </summary>
        public long _fsize;
        public long pos0;
        public long pos1;
        public long logFileTime;
        public FileType docType;
        /// <summary>
        /// Result code shown in ErrorText when status is Error.
        /// </summary>
        public ERetcode rc;
        /// <summary>
        /// Page count or one of the sentinels listed in Pages_Display.
        /// </summary>
        public int pages;
        public Status status;

        /// <summary>
        /// Builds a row for a file on disk; rootLength is taken as given and the archive name is
        /// left empty.
        /// </summary>
        public FileEntry(FileType docType, LongFileInfo finfo, int root)
        {
            mw = Application.Current.MainWindow as MainWindow;
            this.docType = docType;
            name = finfo.Name;
            path = LongPath.GetDirectoryName(finfo.FullName);
            rootLength = root;
            fullpath = finfo.FullName;
            arch = "";
            ext = finfo.Extension.ToLowerInvariant();
            var dscr = mw.printProcessor.fileInfo.GetFileDescrByType(docType);
            type = dscr == null ? "" : dscr.name;
            _fsize = finfo.Length;
            size = Func.ByteSize2ShortString(_fsize);
            date = finfo.LastWriteTime;
            status = Status.Waiting;
            // Multipage types start at 0, so the first Pages_Display read counts them; single-page
            // types are fixed at 1 and never start a count.
            pages = FilesInfo.CanBeMultipage(docType) ? 0 : 1;
        }

        /// <summary>
        /// Builds a row for an entry inside a container: Fullpath is the entry's path inside it and
        /// Archive is the container, and both are handed to GetPagesCount. Path shows the
        /// container, with "::memory::" written as "[memory]".
        /// </summary>
        public FileEntry(FileType docType, Archive.Entry arcEntry)
        {
            mw = Application.Current.MainWindow as MainWindow;
            this.docType = docType;
            name = LongPath.GetFileName(arcEntry.path);
            path = arcEntry.archive.Replace("::memory::", "[memory]");
            rootLength = 0;
            fullpath = arcEntry.path;
            arch = arcEntry.archive;
            ext = LongPath.GetExtension(arcEntry.path).ToLowerInvariant();
            if (arcEntry.mailDeliveryTime != null)
            {
                mailingDeliverytime = arcEntry.mailDeliveryTime.Value;
            }
            var dscr = mw.printProcessor.fileInfo.GetFileDescrByType(docType);
            type = dscr == null ? "" : dscr.name;
            _fsize = arcEntry.size;
            size = Func.ByteSize2ShortString(_fsize);
            // Without a modification time the date stays at the default DateTime.
            if (arcEntry.lastModifiedTime != null) date = arcEntry.lastModifiedTime.Value;
            status = Status.Waiting;

            pages = FilesInfo.CanBeMultipage(docType) ? 0 : 1;
        }

        /// <summary>
        /// Builds a pause row: it has no file, and pages -3 means no count starts and the pages
        /// cell is blank. Status is left at Waiting, the first enum value.
        /// </summary>
        protected FileEntry()
        {
            mw = Application.Current.MainWindow as MainWindow;
            itemType = ListItemType.Pause;
            pages = -3;
            // Ticks plus an ever-increasing counter keep each pause's Fullpath distinct, even for
            // pauses made within the same tick.
            fullpath = "::memory::" + (DateTime.Now.Ticks + unique++).ToString();
            name = T._("- ПАУЗА -", "");
        }

        public static FileEntry GetPause()
        {
            return new FileEntry();
        }

        /// <summary>
        /// Points the row at another path; Path, Archive, the extension and the other cached fields
        /// are left as they were.
        /// </summary>
        public void Reset(string filepath)
        {
            Fullpath = filepath;
            Name = LongPath.GetFileName(filepath);
        }

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        public System.Windows.Media.SolidColorBrush NameColor
        {
            get { return this.IsPause ? Brushes.DarkBlue : Brushes.Black; }
        }

        public string Type
        {
            get { return type; }
            set { type = value; }
        }

        public string Size
        {
            get { return size; }
            set { size = value; }
        }

        public DateTime Date
        {
            get { return date; }
            set { date = value; }
        }

        public string Date_Display
        {
            get { return this.IsPause ? null : date.ToString("yyyy-MM-dd HH:mm"); }
        }

        public string Path
        {
            get { return path; }
            set { path = value; }
        }
        public int RootLength
        {
            get { return rootLength; }
            set { rootLength = value; }
        }
        public string Fullpath
        {
            get { return fullpath; }
            set { fullpath = value; }
        }
        public string Archive
        {
            get { return arch; }
            set { arch = value; }
        }
        /// <summary>
        /// Picks the status icon template from the file list's resources; waiting rows and pause
        /// rows get none.
        /// </summary>
        public DataTemplate StatusImagePath
        {
            get
            {
                if (this.IsPause)
                    return null;
                switch (status)
                {
                    case Status.Running:
                        return mw.FileList.Resources["ImageTemplateRunning"] as DataTemplate;
                    case Status.Paused:
                        return mw.FileList.Resources["ImageTemplatePaused"] as DataTemplate;
                    case Status.Error:
                        return mw.FileList.Resources["ImageTemplateError"] as DataTemplate;
                    case Status.Completed:
                        return mw.FileList.Resources["ImageTemplateOk"] as DataTemplate;
                    default:
                        return null;
                }
            }
        }
        public string ErrorText
        {
            get { return status == Status.Error ? string.Format("ОШИБКА [код " + Func.GetErrorCodeString(rc) + "], подробности в лог-файле") : null; }
        }
        /// <summary>
        /// Used as a row height: "Auto" shows the error line and "0" collapses it.
        /// </summary>
        public string ErrorRowHeight
        {
            get { return status == Status.Error ? "Auto" : "0"; }
        }

        public ImageSource FileIconImagePath
        {
            get
            {
                if (this.IsPause)
                    return null;
                // Icons are cached per extension in a static dictionary shared by all rows, so
                // Func.GetIcon is asked only once per extension, with a temp-folder path carrying
                // that extension.
                if (!IconData.ContainsKey(ext))
                {
                    IconData[ext] = Func.GetIcon(LongPath.GetTempPath() + "dummy" + ext, true);
                }
                return IconData[ext];
            }
        }

        /// <summary>
        /// True once any Item* setter has run, even if it stored a value equal to the global one.
        /// </summary>
        public bool HasSeparateSettings { get { return separateSettings != null; } }

        public int ItemCopies
        {
            get { return separateSettings?.copies ?? mw.printProcessor.settings.copyCount; }
            // The setter compares only against the row's own value, so with no separate settings
            // yet, any assignment (even of the global value) creates them. No change notification
            // is raised. The other Item* properties follow the same pattern.
            set
            {
                if (separateSettings == null || (value != separateSettings.copies))
                {
                    if (separateSettings == null)
                        separateSettings = new FileEntry_SeparateSettings();
                    separateSettings.copies = value;
                }
            }
        }
        public string ItemCopies_Display
        {
            get { return this.IsPause ? null : this.ItemCopies.ToString(); }
        }

        /// <summary>
        /// The fallback is the string form of the global range; "0" stands for all pages, as the
        /// display below shows.
        /// </summary>
        public string ItemPageRange
        {
            get { return separateSettings?.pageRange ?? mw.printProcessor.pageRange.ToString(); }
            set
            {
                if (separateSettings == null || (value != separateSettings.pageRange))
                {
                    if (separateSettings == null)
                        separateSettings = new FileEntry_SeparateSettings();
                    separateSettings.pageRange = value;
                }
            }
        }
        public string ItemPageRange_Display
        {
            get { 
                if (!this.IsPause) {
                    if (this.ItemPageRange == "0")
                        return T._("(все)", "");
                    else
                        return this.ItemPageRange;
                } else
                    return null;
            }
        }

        public SourceTrayId ItemSourceTrayId
        {
            get { return separateSettings?.sourceTrayID ?? mw.printProcessor.settings.firstPageSourceTrayId; }
            set
            {
                if (separateSettings == null || (value != separateSettings.sourceTrayID))
                {
                    if (separateSettings == null)
                        separateSettings = new FileEntry_SeparateSettings();
                    separateSettings.sourceTrayID = value;
                }
            }
        }
        public string ItemPaperSource_Display
        {
            get {
                if (!this.IsPause) {
                    // The tray id is looked up as an int in the settings' name table; an id
                    // missing from it shows as an empty cell.
                    if (!mw.printProcessor.settings.NameOf_SourceTrayIdOrPaperSourceRawKind().ContainsKey((int)ItemSourceTrayId))
                        return "";
                    return mw.printProcessor.settings.NameOf_SourceTrayIdOrPaperSourceRawKind()[(int)ItemSourceTrayId];
                } else
                    return null;
            }
        }

        public PaperSizeId ItemPaperSizeId
        {
            get { return separateSettings?.paperSizeID ?? mw.printProcessor.settings.paperSizeId; }
            set
            {
                if (separateSettings == null || (value != separateSettings.paperSizeID))
                {
                    if (separateSettings == null)
                        separateSettings = new FileEntry_SeparateSettings();
                    separateSettings.paperSizeID = value;
                }
            }
        }
        public string ItemPaperSize_Display
        {
            get {
                if (!this.IsPause) {
                    // As with the tray, a paper size id missing from the name table shows as an
                    // empty cell.
                    if (!mw.printProcessor.settings.NameOf_PaperSizeIdOrPaperKind().ContainsKey((int)ItemPaperSizeId))
                        return "";
                    return mw.printProcessor.settings.NameOf_PaperSizeIdOrPaperKind()[(int)ItemPaperSizeId];
                } else
                    return null;
            }
        }

        public DuplexMode ItemDuplexMode
        {
            get { return separateSettings?.duplexMode ?? mw.printProcessor.settings.duplexMode; }
            set
            {
                if (separateSettings == null || (value != separateSettings.duplexMode))
                {
                    if (separateSettings == null)
                        separateSettings = new FileEntry_SeparateSettings();
                    separateSettings.duplexMode = value;
                }
            }
        }
        public string ItemDuplexMode_Display
        {
            get { return this.IsPause ? null : LocalizedEnums.GetNameOf_DuplexMode(this.ItemDuplexMode); }
        }

        public PageOrientation ItemOrientation
        {
            get { return separateSettings?.pageOrientation ?? mw.printProcessor.settings.pageOrientation; }
            set
            {
                if (separateSettings == null || (value != separateSettings.pageOrientation))
                {
                    if (separateSettings == null)
                        separateSettings = new FileEntry_SeparateSettings();
                    separateSettings.pageOrientation = value;
                }
            }
        }
        public string ItemOrientation_Display
        {
            get { return this.IsPause ? null : LocalizedEnums.GetNameOf_PageOrientation(this.ItemOrientation); }
        }

        public PrinterColorMode ItemColorMode
        {
            get { return separateSettings?.colorMode ?? mw.printProcessor.settings.colorMode; }
            set
            {
                if (separateSettings == null || (value != separateSettings.colorMode))
                {
                    if (separateSettings == null)
                        separateSettings = new FileEntry_SeparateSettings();
                    separateSettings.colorMode = value;
                }
            }
        }
        public string ItemColorMode_Display
        {
            get { return this.IsPause ? null : LocalizedEnums.GetNameOf_PrinterColorMode(this.ItemColorMode); }
        }

        public string ItemCustomText
        {
            // Unlike the other Item* properties there is no global value; without separate
            // settings the text is empty.
            get { return separateSettings?.customText ?? ""; }
            set
            {
                if (separateSettings == null || (value != separateSettings.customText))
                {
                    if (separateSettings == null)
                        separateSettings = new FileEntry_SeparateSettings();
                    separateSettings.customText = value;
                }
            }
        }
        /// <summary>
        /// Null until a row-specific setting is assigned through one of the Item* setters.
        /// </summary>
        public FileEntry_SeparateSettings separateSettings;

        private string name
        {
            get; set;
        }
        private ListItemType itemType;
        private string fullpath
        {
            get; set;
        }
        private int rootLength
        {
            get; set;
        }
        private string path
        {
            get; set;
        }
        private string arch
        {
            get; set;
        }
        private string ext
        {
            get; set;
        }
        private string type
        {
            get; set;
        }
        private string size
        {
            get; set;
        }
        private DateTime date
        {
            get; set;
        }

        private MainWindow mw;
        /// <summary>
        /// Counter shared by all pause rows, used to keep their Fullpath values unique.
        /// </summary>
        private static int unique = 1;
        static Dictionary<string, ImageSource> IconData = new Dictionary<string, ImageSource>();

        public enum Status
        {
            Waiting,
            Running,
            Paused,
            Error,
            Completed
        };
    }

    /// <summary>The print run's rule on a row's status.</summary>
    static class RowStatus
    {
        /// <summary>
        /// A file row a run has printed. A run also marks the pause rows it passes Completed, but
        /// they print nothing.
        /// </summary>
        internal static bool IsPrinted(this FileEntry.Status status, FileEntry.ListItemType type)
        {
            return status == FileEntry.Status.Completed && type != FileEntry.ListItemType.Pause;
        }
    }
}
