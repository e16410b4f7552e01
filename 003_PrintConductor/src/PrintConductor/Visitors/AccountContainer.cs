/*
 * Represents one row of the print task list (a file on disk, an entry inside an archive, or a
 * pause marker) and exposes its name, path, size, status and print settings as strings, brushes
 * and templates for WPF binding. Each print parameter getter returns the task's own value from
 * writerContainer when PublishException allows that parameter, and the global value from the main
 * window's m_Object otherwise. Page and attachment counts are computed lazily. Reading
 * Pages_Display or Attachments_Display starts a static background worker that all tasks share
 * under lockObj. The worker stores the count, and a dispatcher callback notifies the view and
 * starts the next uncounted row. Counting starts only while the main window's ForgotWatcher()
 * reports StartVisitor, and ExcludeException aborts a running count.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;
using System.Windows.Threading;
using Utils;
using PrintConductor.Messages;
using PrintConductor.Visitors;
using ComparatorHelper = PrintConductor.Consumers.HelperComparator;

namespace PrintConductor.Visitors
{
    /// <summary>
    /// Every constructor stores Application.Current.MainWindow, cast to TaskMessage, in
    /// wrapperContainer. The display getters, the page and attachment counting and the global
    /// settings fallbacks all read through that reference.
    /// </summary>
    public class AccountContainer : INotifyPropertyChanged
    {
        #region Constants

        //<summary>
        //lockObj for threads synchronization
        //</summary>
        private static readonly object lockObj = new object();

        //<summary>
        //<remarks>Synchronized access!
        //Should be locked by lockObj</remarks>
        //</summary>
        private static Utils.AbortableBackgroundWorker bgwGetFilePagesNumber = null;

        //<summary>
        //Counter for unique paths of pause tasks
        //</summary>
        private static int taskCount = 1;

        //<summary>
        //Icons cached by file extension
        //</summary>
        private static Dictionary<string, ImageSource> taskContainer = new Dictionary<string, ImageSource>();

        #endregion //Constants

        #region Status_Enum

        //<summary>
        //Describe current state of task
        //</summary>
        public enum Status : int
        {
            /// <summary>
            /// Within this class, status is read by StatusImagePath, ErrorText and ErrorRowHeight.
            /// Every value except Waiting selects a DataTemplate resource named after it, and Error
            /// also shows the error header and its row.
            /// </summary>
            Waiting,     //Готова к печати
            Running,     //Идет печать или включен мониторинг
            Paused,      //Приостановлена пользователем
            Error,       //Приостановлена из-за ошибки на завершающем этапе печати, либо монитринг подпапок был неполным из-за файлов с длинными именами
            Completed    //Обработана (напечатана, если не было ошибок на завершающем этапе)
        }

        #endregion //Status_Enum

        #region Type_Filesystem_Enum

        //<summary>
        //Type of SourceTask
        //</summary>
        public enum PrincipalPermissionMode
        {
            /// <summary>
            /// The kind lives in _IndexerContainer, whose default value 0 is File, so the file and
            /// archive constructors produce File tasks without setting it; only the pause
            /// constructor and DisableException change it. Most display getters return null for
            /// anything but File, which leaves those cells blank on pause rows.
            /// </summary>
            File = 0,               //File or archive entry
            Pause = 1,              //Pause
            EmptyFolder = 2         //Pause for an empty folder
        }

        #endregion //Type_Filesystem_Enum

        internal bool _ProxyContainer = false;

        /// <summary>
        /// Mail delivery time of an archive entry. DateTime.MinValue means no value was supplied,
        /// and MailDeliveryTime_Display then shows a localized placeholder. Only the archive-entry
        /// constructor assigns it, and only when the entry carries a value.
        /// </summary>
        internal DateTime systemContainer = DateTime.MinValue;

        /// <summary>
        /// Duplicate index taken from Archive.Entry.duplicateIndex by the archive constructor; file
        /// and pause tasks keep -1, and PrepareAlgo returns the value unchanged.
        /// </summary>
        private int queueContainer = -1;

        #region Fields

        //<summary>
        //Источник задачи
        //</summary>
        private PrincipalPermissionMode _IndexerContainer;

        //<summary>
        //Имя отображаемое в ListView
        //</summary>
        private string m_DefinitionContainer;

        //<summary>
        //Путь отображаемый в ListView
        //</summary>
        private string _CustomerContainer;

        //<summary>
        //Default number of copies
        //</summary>
        private int _PublisherContainer;

        //<summary>
        //Полный путь к файлу
        //</summary>
        private string m_ParamsContainer;

        //<summary>
        //Путь к архиву, иначе пусто
        //</summary>
        private string _MockContainer;

        //<summary>
        //Тип файла: pdf, jpeg etc
        //</summary>
        private string _ExporterContainer;

        //<summary>
        //Тип файла полностью
        //</summary>
        private string parserContainer;

        //<summary>
        //File size as short string
        //</summary>
        private string _SerializerContainer;

        //<summary>
        //FS date and time
        //</summary>
        private DateTime _FilterContainer;
        //<summary>
        //File size
        public long _StubContainer;

        /// <summary>
        /// ErrorDetailsBtnVisibility shows the error-details button only when both this value and
        /// m_ProducerContainer are nonzero; nothing in this class assigns either of them.
        /// </summary>
        public long readerContainer;

        public long m_ProducerContainer;

        public long prototypeContainer;

        //<summary>
        //File type: text, rtf, pdf etc
        //</summary>
        public Utils.FileType consumerContainer;

        //<summary>
        //Value containes error message
        //</summary>
        public Utils.RC factoryContainer;

        //<summary>
        //How many copies of this task were printed
        //</summary>
        public int m_RulesContainer = 0;

        //<summary>
        //When last printed
        //</summary>
        public DateTime m_ManagerContainer = DateTime.MinValue;

        //<summary>
        //Task_pages - pages in current file
        //>1 for *.doc/*.tif or others, 1 for other types
        //<0 for corrupted \ unavailable etc files, 0 if not counted yet
        //>=0 for normal file
        public int methodContainer;

        //<summary>
        //Number of attachments, <0 for special states
        //</summary>
        public int m_BroadcasterContainer = -1;

        //<summary>
        //Separate print settings of this task, null if common settings are used
        //</summary>
        public PrintConductor.Dictionaries.CustomerContainerDic writerContainer;

        #endregion //Fields

        #region Properties

        //<summary>
        //Current status of task
        //</summary> 
        public AccountContainer.Status m_InfoContainer;

        //<summary>
        //Возвращает окно, в котором находится задача
        //</summary>
        private readonly PrintConductor.Messages.TaskMessage wrapperContainer;

        #endregion //Properties

        #region ColumnValues_Typed

        //<summary>
        //Source of Task
        //</summary>
        public AccountContainer.PrincipalPermissionMode RegisterException()
        {
            return _IndexerContainer;
        }

        public void NewException(AccountContainer.PrincipalPermissionMode reference)
        {
            _IndexerContainer = reference;
        }

        /// <summary>
        /// RateException, StopException and PopException each test the stored kind; RateException
        /// is the guard most display getters use to return null for pause and empty-folder rows.
        /// </summary>
        public bool RateException()
        {
            return this.RegisterException() == AccountContainer.PrincipalPermissionMode.File;
        }

        public bool StopException()
        {
            return this.RegisterException() == AccountContainer.PrincipalPermissionMode.Pause;
        }

        public bool PopException()
        {
            return this.RegisterException() == AccountContainer.PrincipalPermissionMode.EmptyFolder;
        }

        /// <summary>
        /// For a file, shows the delivery time in the general short pattern (short date plus short
        /// time of the current culture). Shows the localized placeholder while systemContainer
        /// still holds MinValue.
        /// </summary>
        public string MailDeliveryTime_Display
        {
            get
            {
                if (!RateException()) return null;
                if (systemContainer == DateTime.MinValue)
                    return Utils.Localization.T._("-not delivered-");
                else
                    return systemContainer.ToString("g");
            }
        }
        #endregion

        #region Destructor

        /// <summary>
        /// Detaches this task's two counting handlers from the shared static worker when one
        /// exists. Removing a handler that is not currently subscribed does nothing, so both
        /// removals are made without checking which one is attached.
        /// </summary>
        ~AccountContainer()
        {
            if (bgwGetFilePagesNumber != null)
            {
                bgwGetFilePagesNumber.DoWork -= new DoWorkEventHandler(RunException);
                bgwGetFilePagesNumber.DoWork -= new DoWorkEventHandler(CompareException);
            }
        }

        #endregion //Destructor

        #region INotifyPropertyChanged

        //<summary>
        //Event for INotifyPropertyChanged
        //<summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raising Pages_Display or Attachments_Display here is what moves lazy counting along:
        /// whatever re-reads those properties calls ViewException or CalcException, which can start
        /// the worker for this task.
        /// </summary>
        public virtual void OnPropertyChanged(string item)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(item));
            }
        }

        #endregion //INotifyPropertyChanged

        #region Functions_static

        //<summary>
        //Stops getting number of files, because user want to start
        //We have to do that, because not so big amount of doc\rtf files can slow getting its number
        //</summary>
        public static void ExcludeException()
        {
            // Acts only while a count is in progress. It calls m_Object.ForceCloseProcess(), logs
            // a warning, then aborts, disposes and nulls the static worker so the next
            // ViewException or CalcException creates a fresh one. A task whose count was cut off
            // keeps its in-process value (-1 for pages, -2 for attachments), because only the
            // worker handlers write results.
            if (bgwGetFilePagesNumber?.IsBusy ?? false)
            {
                PrintConductor.Messages.TaskMessage frmMain = System.Windows.Application.Current.MainWindow as PrintConductor.Messages.TaskMessage;

                frmMain.m_Object.ForceCloseProcess();
                frmMain.config.Warning("Getting file pages number was aborted because user started printing process!");

                bgwGetFilePagesNumber.Abort();
                bgwGetFilePagesNumber.Dispose();
                bgwGetFilePagesNumber = null;
            }
        }

        //<summary>
        //Updates Tasks_Count_Display property for next item in ListView if Task_pages for this item == 0
        //Needs if user added more tasks when bgwGetFilePagesNumber is busy
        //24.06.2016 Now, we wait while app gets its values, all others items should be not 0, and info about them should be added as well
        //</summary>        
        private void MoveException()
        {
            // Runs on the UI thread after RunException finished. This task is notified first so
            // its cell shows the new count; if the count came back as 0 because the file was
            // locked, re-reading Pages_Display starts another attempt for this same task.
            OnPropertyChanged("Pages_Display");

            // A VirtualizingStackPanel with virtualization on creates ListViewItem containers only
            // for realized rows, so this first pass reaches only rows that currently have
            // containers.
            List<ListViewItem> lvii_found = Utils.Func.GetVisualChildren<ListViewItem>(
                Utils.Func.FindChild(wrapperContainer.FileList_view, (DependencyObject obj) => obj is VirtualizingStackPanel) as VirtualizingStackPanel
                );
            if (lvii_found != null)
            {
                int count0 = 0;
                // Finds the first other realized row still at 0 and only raises its notification;
                // that row's count starts when its Pages_Display is read again. count0 works as a
                // found flag and never exceeds 1 because of the break.
                foreach (ListViewItem lvi in lvii_found)
                {
                    AccountContainer tmp = lvi.Content as AccountContainer;
                    if (tmp != null)
                        if (tmp != this)
                            if (tmp.methodContainer == 0)
                            {
                                tmp.OnPropertyChanged("Pages_Display"); //Then count of getting pages == 0, call OnPropertyChanged for setting "?"
                                count0++;
                                break;
                            }
                }
                // When no realized row is waiting, the whole Items collection is walked in order
                // and ViewException is called directly on the first task still at 0, so rows
                // without containers are counted too.
                if (count0 == 0)
                {
                    System.Collections.IEnumerator enmr = wrapperContainer.FileList_view.Items.GetEnumerator();
                    while (enmr.MoveNext())
                    {
                        AccountContainer tmpVW = (AccountContainer)enmr.Current;
                        if (tmpVW.methodContainer == 0)
                        {
                            tmpVW.ViewException();
                            break;
                        }
                    }
                }
                // The window's SBInfo_List notification is raised after every completed count,
                // whether or not another task was started.
                wrapperContainer.OnPropertyChanged("SBInfo_List");
            }
        }

        /// <summary>
        /// Worker-thread handler for one page count. It holds lockObj for the whole count and first
        /// removes itself from DoWork, so the next RunWorkerAsync on the reused worker runs only
        /// the handler added for the next task. If the task processor has left the StartVisitor
        /// state, it returns without writing a result or scheduling the UI step.
        /// </summary>
        private void RunException(object sender, DoWorkEventArgs e)
        {
            lock (lockObj)
            {
                bgwGetFilePagesNumber.DoWork -= new DoWorkEventHandler(RunException);
                if (wrapperContainer.ForgotWatcher() != PrintConductor.Messages.TaskMessage.StructModelVisitor.StartVisitor)
                    return;

                Utils.RC retval;
                retval = wrapperContainer.m_Object.GetPagesCount(
                    ConcatAlgo(), Archive,
                    out int pagecnt,
                    wrapperContainer.m_Facade._DatabaseComparator,
                    wrapperContainer.m_Facade.m_ClientComparator, wrapperContainer.m_Object.srcPwd);
                // Maps the return code onto the methodContainer scheme. A locked file resets to 0
                // so the next read retries. Success stores the count, with 0 pages stored as -4 so
                // the cell shows 0 instead of ?. Any other code stores -2 and logs a warning with
                // the code's description. Example: OK with pagecnt 12 stores 12; OK with 0 stores
                // -4.
                switch (retval)
                {
                    case Utils.RC._DOOR_LOCKED__TRY_LATER:
                        this.methodContainer = 0; //not counted yet, try later
                        break;
                    case Utils.RC.OK:
                        this.methodContainer = (pagecnt == 0 ? -4 : pagecnt); //EmptyDocument
                        break;
                    default:
                        this.methodContainer = -2; //ErrorAndTryLater
                        wrapperContainer.config.Warning("Get pages number err: \"" + this.Name + "\", " + retval.GetDescription());
                        break;
                }
                // The UI step is queued at Input priority. SetException then runs MoveException on
                // the dispatcher thread, which is where ListView containers may be touched.
                System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(SetException),
                   DispatcherPriority.Input);
            }
        }
        #endregion //Functions_static

        /// <summary>
        /// Reading this property has side effects: ViewException may start a background count, so
        /// each read by a binding can launch work.
        /// </summary>
        public string Pages_Display
        {
            get { return ViewException(); }
        }

        private string ViewException()
        {
            // A count starts only for a task at 0 while the task processor reports StartVisitor.
            // Single-page types start at 1 and pause or empty-folder tasks at -3, so they never
            // enter this branch.
            if (methodContainer == 0 && wrapperContainer.ForgotWatcher() == PrintConductor.Messages.TaskMessage.StructModelVisitor.StartVisitor)
            {
                // Only one count runs at a time on the shared worker. When it is busy,
                // CallException repeats this check later at ContextIdle priority, below input and
                // rendering work, so a waiting task keeps retrying until the worker is free.
                if (bgwGetFilePagesNumber?.IsBusy ?? false)
                {
                    Application.Current.Dispatcher.BeginInvoke(new Action(CallException),
                       DispatcherPriority.ContextIdle);
                }
                else
                {
                    // -1 is written before the lock is taken so the cell can show the ellipsis at
                    // once. The worker is created on first use or after ExcludeException nulled
                    // it, and each start subscribes exactly one RunException handler, which
                    // RunException removes again.
                    methodContainer = -1; //InProcess
                    //Potential deadlock reason: sleeping + some locking inside it
                    lock (lockObj)
                    {
                        if (bgwGetFilePagesNumber == null)
                            bgwGetFilePagesNumber = new Utils.AbortableBackgroundWorker();
                        bgwGetFilePagesNumber.DoWork += new DoWorkEventHandler(RunException);
                        bgwGetFilePagesNumber.RunWorkerAsync();
                    }
                }
            }
            // Positive values are real page counts; 1 is also the value the constructors set up
            // front for types that CanBeMultipage rejects.
            switch (this.methodContainer)
            {
                case -4: //EmptyDocument
                    return "0";
                case -3: //NoPages
                    return "";
                case -2: //ErrorAndTryLater
                    return "???";
                case -1: //InProcess
                    return "…"; // ellipsis character ("..."), constant status while getting pages number
                case 0: //not counted yet
                    return "?";
                default:
                    return this.methodContainer.ToString();
            }
        }

        /// <summary>
        /// Updates Attachments_Display property for next item in PrintConductor ListView if Num_Attache for this item == -1
        /// Needs if user added more tasks when bgwGetFilePagesNumber is busy
        /// We wait while app gets its values, all others items should be not -1, and info about them should be added as well
        /// </summary>        
        private void RestartException()
        {
            // Attachment counterpart of MoveException, run on the UI thread after
            // CompareException. It looks for the next task whose attachment count is still -1
            // rather than 0. Unlike the page version, it does not raise SBInfo_List.
            OnPropertyChanged("Attachments_Display");

            var lviiFound = Utils.Func.GetVisualChildren<ListViewItem>(
                Utils.Func.FindChild(wrapperContainer.FileList_view, obj => obj is VirtualizingStackPanel)
                as VirtualizingStackPanel);

            if (lviiFound != null)
            {
                int count01 = 0;
                // The query yields realized rows other than this one whose attachment count is -1;
                // only the first is notified, and count01 records whether one was found.
                foreach (var tmp in from ListViewItem lvi in lviiFound
                                    select lvi.Content as AccountContainer
                                        into tmp
                                    where tmp != null
                                    where tmp != this
                                    where tmp.m_BroadcasterContainer == -1
                                    select tmp)
                {
                    tmp.OnPropertyChanged("Attachments_Display");
                    count01++;
                    break;
                }
                // Falls back to all Items in order and calls CalcException directly on the first
                // task still at -1.
                if (count01 == 0)
                {
                    var enmr = wrapperContainer.FileList_view.Items.GetEnumerator();
                    while (enmr.MoveNext())
                    {
                        AccountContainer tmpVW = (AccountContainer)enmr.Current;
                        if (tmpVW.m_BroadcasterContainer == -1)
                        {
                            tmpVW.CalcException();
                            break;
                        }
                    }
                }
            }
        }

        //<summary>
        //Gets attaches number
        //</summary>
        private void CompareException(object sender, DoWorkEventArgs e)
        {
            // Worker-thread handler for one attachment count, built like RunException: it removes
            // its own DoWork subscription under lockObj and stops silently if the task processor
            // is no longer in StartVisitor state. retcnt is used only when the call returns OK.
            // The call also receives m_Object.srcPwd by reference, so it can change that shared
            // value.
            int retcnt = 0;
            lock (lockObj)
            {
                bgwGetFilePagesNumber.DoWork -= new DoWorkEventHandler(CompareException);
                if (wrapperContainer.ForgotWatcher() != PrintConductor.Messages.TaskMessage.StructModelVisitor.StartVisitor)
                    return;
                Utils.RC retval;
                retval = this.wrapperContainer.m_Object.GetAttachmentCount(this.ConcatAlgo(), this.Archive, ref retcnt, ref this.wrapperContainer.m_Object.srcPwd);
                // Locked maps to -1 so the next read retries, and OK maps to the count. A type
                // that cannot have attachments maps to -5, which shows a blank cell. Anything else
                // maps to -3 and logs a warning. Example: OK with retcnt 3 stores 3; a failure
                // code stores -3 and the cell shows ???.
                switch (retval)
                {
                    case Utils.RC._DOOR_LOCKED__TRY_LATER:
                        this.m_BroadcasterContainer = -1; //not counted yet, try later
                        break;
                    case Utils.RC.OK:
                        this.m_BroadcasterContainer = retcnt;
                        break;
                    case Utils.RC.FILE_TYPE_CAN_HAWE_NO_ATTACHMENTS:
                        this.m_BroadcasterContainer = -5; //CanHaveNoAttachments
                        break;
                    default:
                        this.m_BroadcasterContainer = -3; //ErrorAndTryLater
                        this.wrapperContainer.config.Warning("Get attachment count err: \"" + this.Name + "\", " + retval.GetDescription());
                        break;
                }
                // As on the page path, the UI step DeleteException, which runs RestartException,
                // is queued at Input priority.
                Application.Current.Dispatcher.BeginInvoke(new Action(DeleteException),
                    System.Windows.Threading.DispatcherPriority.Input);
            }
        }

        /// <summary>
        /// As with Pages_Display, a read can start a background count through CalcException.
        /// </summary>
        public string Attachments_Display
        {
            get
            {
                return this.CalcException();
            }
        }

        private string CalcException()
        {
            // Attachment codes are shifted against the page codes. Here -1 means not counted and
            // -2 in process; pages use 0 and -1 for those states.
            if (this.m_BroadcasterContainer == -1) //Num_Attache not getted yet?
            {
                // A type without attachments gets -5 here. That value survives only when the task
                // processor is not in StartVisitor state; otherwise the branch below overwrites it
                // with -2 and the worker's return code decides.
                if (Utils.FilesInfo.CanHasAttachments(this.ConcatAlgo()) == false) //FileType.XML, FileType.TXT, FileType.IMAGE can't have attachments
                    this.m_BroadcasterContainer = -5; //CanHaveNoAttachments
                PrintConductor.Messages.TaskMessage.StructModelVisitor retStructModelVisitor = this.wrapperContainer.ForgotWatcher();
                if (retStructModelVisitor == PrintConductor.Messages.TaskMessage.StructModelVisitor.StartVisitor) //TaskProcessor canWork
                {
                    // Same single-worker rule as ViewException: while the worker is busy,
                    // WriteException repeats CalcException at ContextIdle priority.
                    if (bgwGetFilePagesNumber?.IsBusy ?? false)
                    {
                        System.Windows.Application.Current.Dispatcher.BeginInvoke(new Action(this.WriteException),
                            System.Windows.Threading.DispatcherPriority.ContextIdle);
                    }
                    else
                    {
                        //Potential deadlock reason: sleeping + some locking inside it
                        this.m_BroadcasterContainer = -2; //InProcess
                        lock (lockObj)
                        {
                            if (bgwGetFilePagesNumber == null)
                                bgwGetFilePagesNumber = new Utils.AbortableBackgroundWorker();
                            bgwGetFilePagesNumber.DoWork += new DoWorkEventHandler(this.CompareException);
                            bgwGetFilePagesNumber.RunWorkerAsync();
                        }
                    }
                }
            }
            // Codes -5 and -4 both give an empty cell. -3 marks an error, -2 shows the in-progress
            // ellipsis and -1 means not yet counted. Zero or more is the actual attachment count.
            switch (this.m_BroadcasterContainer)
            {
                case -5: //CanHaveNoAttachments
                    return "";
                case -4:
                    return "";
                case -3: //ErrorAndTryLater
                    return "???";
                case -2: //InProcess
                    return "…"; // ellipsis character ("..."), constant status while getting attachments
                case -1: //not counted yet
                    return "?";
                default:
                    return this.m_BroadcasterContainer.ToString();
            }
        }

        //<summary>
        //Color for last page
        //</summary>
        public SolidColorBrush Pages_Color
        {
            get
            {
                // Only the page error state -2 turns the count red; locked, empty, in-progress and
                // counted states all stay black.
                if (this.methodContainer == -2) //ErrorAndTryLater
                    return Brushes.Red;
                else
                    return Brushes.Black;
            }
        }

        //<summary>
        //Implicit constructor for files
        //</summary>
        public AccountContainer(Utils.FileType def, Utils.LongFileInfo b, int column_proc)
        {
            // Path is the containing directory, while m_ParamsContainer holds the full path.
            // Archive stays empty, which is how VerifyAlgo and String_0 tell a disk file from an
            // archive entry.
            wrapperContainer = System.Windows.Application.Current.MainWindow as PrintConductor.Messages.TaskMessage;
            this.consumerContainer = def;
            this.m_DefinitionContainer = b.Name;
            this._CustomerContainer = Utils.LongPath.GetDirectoryName(b.FullName);
            this._PublisherContainer = column_proc; // just default number of copies
            this.m_ParamsContainer = b.FullName;
            this._MockContainer = ""; //We don't need this for files in filesystem, Archive is string with full path to archive
            // The extension is lowercased because it keys the static icon cache, so .PDF and .pdf
            // share one icon.
            this._ExporterContainer = b.Extension.ToLowerInvariant();

            Utils.FilesInfo.FileFormatDescription cps = wrapperContainer.m_Object.fileInfo.GetFileDescrByType(def);
            // The long type name falls back to an empty string when the file-info table has no
            // description for this type.
            this.parserContainer = cps == null ? "" : cps.name; ;
            this._StubContainer = b.Length;
            this._SerializerContainer = Utils.Func.ByteSize2ShortString(_StubContainer);
            this._FilterContainer = b.LastWriteTime;
            this.m_InfoContainer = Status.Waiting;
            this.methodContainer = Utils.FilesInfo.CanBeMultipage(def) ? 0 : 1; //not counted yet : single pages=1
        }

        //<summary>
        //Implicit constructor for entries in archives
        //</summary>
        public AccountContainer(Utils.FileType info, Utils.Archive.Entry connection)
        {
            wrapperContainer = System.Windows.Application.Current.MainWindow as PrintConductor.Messages.TaskMessage;
            this.consumerContainer = info;
            // Name is the entry's file name, while Path is the archive string with every * turned
            // into a backslash. The raw archive string is kept in Archive. Example: archive
            // C:\a.zip*b.zip gives Path C:\a.zip\b.zip.
            this.m_DefinitionContainer = Utils.LongPath.GetFileName(connection.path);
            this._CustomerContainer = connection.archive.Replace("*", "\\");
            this._PublisherContainer = 0;
            this.m_ParamsContainer = connection.path; //since archive is saved separately 
            this._MockContainer = connection.archive;
            this.queueContainer = connection.duplicateIndex;
            this._ExporterContainer = Utils.LongPath.GetExtension(connection.path).ToLowerInvariant();

            if (connection.mailDeliveryTime != null)
            {
                this.systemContainer = connection.mailDeliveryTime.Value;
            }

            Utils.FilesInfo.FileFormatDescription cps = wrapperContainer.m_Object.fileInfo.GetFileDescrByType(info);
            this.parserContainer = cps == null ? "" : cps.name; ;
            this._StubContainer = connection.size;
            this._SerializerContainer = Utils.Func.ByteSize2ShortString(_StubContainer);
            // Without a last-modified time, Date keeps default(DateTime), and Date_Display shows
            // that default value.
            if (connection.lastModifiedTime != null)
            {
                this._FilterContainer = connection.lastModifiedTime.Value;
            }

            this.m_InfoContainer = Status.Waiting;
            this.methodContainer = Utils.FilesInfo.CanBeMultipage(info) ? 0 : 1; //not counted yet : single pages=1
        }

        //<summary>
        //Constructor for pause tasks
        //</summary>
        protected AccountContainer()
        {
            // Pause tasks report -3 pages, which shows a blank cell and never triggers a count;
            // Archive, size and date fields keep their defaults.
            wrapperContainer = System.Windows.Application.Current.MainWindow as PrintConductor.Messages.TaskMessage;
            this.NewException(AccountContainer.PrincipalPermissionMode.Pause);

            //set default props for paused by Self items
            this.methodContainer = -3; //NoPages
            // The key is * followed by the current tick count plus a static counter. Example:
            // ticks 1000 with taskCount 1 gives *1001 and leaves taskCount at 2, so the next pause
            // created in the same tick gets *1002.
            this.m_ParamsContainer = "*" + (DateTime.Now.Ticks + taskCount++).ToString();
            this.Name = Utils.Localization.T._("-Pause-"); //I18n: Pause
        }

        //<summary>
        //Creates pause task set by user
        //</summary>
        public static AccountContainer PushException()
        {
            return new AccountContainer();
        }

        //<summary>
        //Creates pause task set by app itself for an empty folder
        //</summary>
        public static AccountContainer DisableException(string asset)
        {
            // Built on a pause task and then switched to EmptyFolder. Path holds the folder, Name
            // holds a localized label with the folder in quotes, and the * key from the pause
            // constructor remains its full path.
            AccountContainer apt = new AccountContainer();
            apt.NewException(AccountContainer.PrincipalPermissionMode.EmptyFolder);
            apt.Path = asset;
            apt.Name = Utils.Localization.T._("Empty folder:") + " \"" + asset + "\"";
            return apt;
        }

        //<summary>
        //Sets full path and name of task
        //</summary>
        public void AssetException(string res)
        {
            // Sets the full path first and then takes Name from its last segment; Path is left
            // unchanged.
            this.ForgotAlgo(res);
            this.Name = Utils.LongPath.GetFileName(res);
        }

        //<summary>
        //Name property for representation
        //</summary>
        public string Name
        {
            get
            {
                return this.m_DefinitionContainer;
            }
            set
            {
                this.m_DefinitionContainer = value;
            }
        }

        //<summary>
        //Color for Name:
        //Black for normal tasks, DarkBlue for paused by user,
        //Gray for empty folders
        //</summary>
        public SolidColorBrush NameColor
        {
            get
            {
                switch (this.RegisterException())
                {
                    case AccountContainer.PrincipalPermissionMode.Pause: //Task is paused by user
                        return Brushes.DarkBlue;
                    case AccountContainer.PrincipalPermissionMode.EmptyFolder: //Source is an empty folder
                        return Brushes.Gray;
                    default:
                        return Brushes.Black;
                }
            }
        }

        //<summary>
        //Type property for representation
        //Represents this.Type_Display
        //</summary>
        public string Type
        {
            get
            {
                return this.parserContainer;
            }
            set
            {
                this.parserContainer = value;
            }
        }

        //<summary>
        //Size property for representation
        //</summary>
        public string Size
        {
            get
            {
                return this._SerializerContainer;
            }
            set
            {
                this._SerializerContainer = value;
            }
        }

        //<summary>
        //Date property for representation
        //</summary>
        public DateTime Date
        {
            get
            {
                return this._FilterContainer;
            }
            set
            {
                this._FilterContainer = value;
            }
        }

        //<summary>
        //Date property for representation
        //</summary>
        public string Date_Display
        {
            get
            {
                // Pause and empty-folder rows get null; files show Date in the general short
                // pattern of the current culture.
                if (!this.RateException())
                    return null;
                return this.Date.ToString("g");
            }
        }

        //<summary>
        //Path property for representation
        //</summary>
        public string Path
        {
            get
            {
                return this._CustomerContainer;
            }
            set
            {
                this._CustomerContainer = value;
            }
        }

        //<summary>
        //Default number of copies
        //</summary>
        public int RevertException()
        {
            return this._PublisherContainer;
        }

        public void ValidateAlgo(int version_config)
        {
            this._PublisherContainer = version_config;
        }

        //<summary>
        //Full path to file
        //</summary>
        public string ConcatAlgo()
        {
            return this.m_ParamsContainer;
        }

        public void ForgotAlgo(string key)
        {
            this.m_ParamsContainer = key;
        }

        public string Archive
        {
            get
            {
                return this._MockContainer;
            }
            set
            {
                this._MockContainer = value;
            }
        }

        //<summary>
        //Index of duplication if this task came from an archive
        //</summary>
        public int PrepareAlgo()
        {
            return queueContainer;
        }

        //<summary>
        //Full path to got task, with FS/archive notation if needs
        //</summary>
        public string VerifyAlgo()
        {
            // For an archive entry, leading backslashes are trimmed from the entry path before it
            // is combined with Path. Example: entry \docs\x.pdf in archive C:\a.zip joins C:\a.zip
            // with docs\x.pdf. Disk files return the stored full path unchanged.
            if (!Archive.IsNullOrEmpty())
                return Utils.LongPath.Combine(Path, ConcatAlgo().TrimStart('\\'));
            else
                return ConcatAlgo();
        }

        //<summary>
        //Dir for got task
        //</summary>
        public string String_0
        {
            get
            {
                // Same distinction for the directory: an archive entry's directory is Path
                // combined with the entry's own directory part, while a disk file's directory is
                // Path itself.
                if (!Archive.IsNullOrEmpty())
                    return Utils.LongPath.Combine(Path, Utils.LongPath.GetDirectoryName(ConcatAlgo().TrimStart('\\')));
                else
                    return Path;
            }
        }
    

        //<summary>
        //Type property for representation
        //Represents this.Type with icons
        //</summary>
        public DataTemplate StatusImagePath
        {
            get
            {
                // Templates are looked up by key in the ListView's resources and cast with as, so
                // a missing key yields null; Waiting and non-file rows also give null.
                if (!RateException()) return null;
                switch (m_InfoContainer)
                {
                    case Status.Waiting: return null;

                    case Status.Running:
                        return wrapperContainer.FileList_view.Resources["Status_Running"] as DataTemplate;

                    case Status.Paused:
                        return wrapperContainer.FileList_view.Resources["Status_Paused"] as DataTemplate;

                    case Status.Error:
                        return wrapperContainer.FileList_view.Resources["Status_Error"] as DataTemplate;

                    case Status.Completed:
                        return wrapperContainer.FileList_view.Resources["Status_Completed"] as DataTemplate;
                }
                return null;
            }
        }

        //<summary>
        //Header for error log
        //</summary>
        public string ErrorText
        {
            get
            {
                // factoryContainer supplies the return code whose description forms the header; it
                // is read only while the status is Error.
                if (m_InfoContainer == Status.Error)
                {
                    return string.Format("Error: " + factoryContainer.GetDescription() + ".");
                }
                return null;
            }
        }

        //<summary>
        //Height for error row
        //</summary>
        public string ErrorRowHeight
        {
            get
            {
                // The strings 0 and Auto are height values, so the error row collapses for every
                // status except Error.
                if (m_InfoContainer != Status.Error)
                    return "0";
                else
                    return "Auto";
            }
        }

        //<summary>
        //Visibility for error log button
        //</summary>
        public Visibility ErrorDetailsBtnVisibility
        {
            get
            {
                // Hidden rather than Collapsed keeps the button's layout space when it is not
                // shown.
                if (readerContainer != 0 && m_ProducerContainer != 0)
                    return Visibility.Visible;
                else
                    return Visibility.Hidden;
            }
        }

        //<summary>
        //Icon for file type
        //</summary>
        public ImageSource FileIconImagePath
        {
            get
            {
                // The static cache is keyed by lowercased extension, so the icon is fetched once
                // per extension for all tasks. GetIcon is given a temp path named dummy plus the
                // extension rather than the task's own file, which makes the result depend on the
                // extension alone.
                if (this.RateException() == false)
                    return null;
                
                if (taskContainer.ContainsKey(_ExporterContainer) == false)
                {
                    //Deduce icon for given file type
                    taskContainer[_ExporterContainer] = Utils.Func.GetIcon(Utils.LongPath.GetTempPath()
                                           + "dummy" + _ExporterContainer, true);
                }

                return taskContainer[_ExporterContainer];
            }
        }

        //<summary>
        //Whether task has its own print settings
        //</summary>
        public bool HasSeparateSettings
        {
            get
            {
                return writerContainer != null;
            }
        }

        //<summary>
        //Item Copies
        //</summary>
        public int DefineAlgo()
        {
            // This is the pattern for every setting getter: the task's own value wins when
            // PublishException allows the parameter, and otherwise the global value from
            // m_Object.ps is used. Once writerContainer exists, every allowed parameter reads from
            // it, including ones never set on this task, which then report whatever
            // CustomerContainerDic holds.
            if (PublishException(ComparatorHelper.OLEROLE.Copies))
                return writerContainer.reponseContainer;
            return wrapperContainer.m_Object.ps.copies;
        }

        //<summary>
        //Item Copies
        //</summary>
        public void CloneAlgo(int infoend)
        {
            // This is the pattern for every setter. The holder is created on first use, so any
            // call, even one passing the current global value, makes HasSeparateSettings true. A
            // value equal to the stored one is not written again.
            if (writerContainer == null || infoend != writerContainer.reponseContainer)
            {
                if (writerContainer == null)
                    writerContainer = new PrintConductor.Dictionaries.CustomerContainerDic();
                writerContainer.reponseContainer = infoend;
            }
        }

        public string ItemCopies_Display
        {
            get
            {
                if (!RateException())
                    return null;

                return DefineAlgo().ToString();
            }
        }

        public FontWeight ItemCopies_DisplayBold
        {
            get
            {
                // Bold marks a copies override that differs from the global count; an override
                // equal to the global value stays regular. The other DisplayBold getters apply the
                // same rule to their own parameter.
                if (PublishException(ComparatorHelper.OLEROLE.Copies) && writerContainer.reponseContainer != wrapperContainer.m_Object.ps.copies)
                    return FontWeights.Bold;
                return FontWeights.Regular;
            }
        }

        //<summary>
        //Item page range
        //</summary>
        public string MapAlgo()
        {
            if (PublishException(ComparatorHelper.OLEROLE.PageRange))
                return writerContainer.m_ClassContainer;
            return wrapperContainer.m_Object.pageRange;
        }

        //<summary>
        //Item page range
        //</summary>
        public void LogoutAlgo(string ident)
        {
            if (writerContainer == null || ident != writerContainer.m_ClassContainer)
            {
                if (writerContainer == null)
                    writerContainer = new PrintConductor.Dictionaries.CustomerContainerDic();
                writerContainer.m_ClassContainer = ident;
            }
        }

        public string ItemPageRange_Display
        {
            get
            {
                if (!RateException())
                    return null;

                // The page range text all is replaced by the localized All pages label; any other
                // range is shown as stored.
                if (MapAlgo() == "all")
                    return Utils.Localization.T._("All pages");
                else
                    return MapAlgo();
            }
        }

        public FontWeight ItemPageRange_DisplayBold
        {
            get
            {
                if (PublishException(ComparatorHelper.OLEROLE.PageRange) && writerContainer.m_ClassContainer != wrapperContainer.m_Object.pageRange)
                    return FontWeights.Bold;
                return FontWeights.Regular;
            }
        }

        //<summary>
        //If PaperSource is setted for this document
        //</summary>
        public Utils.SourceTrayId MoveAlgo()
        {
            if (PublishException(ComparatorHelper.OLEROLE.PaperSource))
                return writerContainer.m_DatabaseContainer;
            return wrapperContainer.m_Object.ps.paperSourceForDocument;
        }

        //<summary>
        //If PaperSource is setted for this document
        //Item papersource
        //</summary>
        public void RunAlgo(Utils.SourceTrayId param)
        {
            if (writerContainer == null || param != writerContainer.m_DatabaseContainer)
            {
                if (writerContainer == null)
                    writerContainer = new PrintConductor.Dictionaries.CustomerContainerDic();
                writerContainer.m_DatabaseContainer = param;
            }
        }
        
        public string ItemPaperSource_Display
        {
            get
            {
                if (!RateException())
                    return null;
            
                // altStr names the tray for the whole document. With page-specific trays, each
                // page key is listed with its tray, separated by semicolons, and a second line
                // names the tray for other pages. Example: entry 1 mapped to 7, PaperSources
                // naming 7 as Tray A, and document tray 15 unlisted give 1 → Tray A on the first
                // line and Other pages → 15 on the second.
                string altStr = AwakeException((int)MoveAlgo());
            
                if (TrayIdForPages.IsNullOrEmpty())
                    return altStr;

                string  result = "";

                foreach (var tmp in TrayIdForPages)
                {
                    if (!result.IsEmpty())
                        result += "; ";
                    result += tmp.Key + " → " + AwakeException(tmp.Value);
                }
                result += string.Format("\n" + Utils.Localization.T._("Other pages → {0}"), altStr);
                return result;
            }
        }

        public FontWeight ItemPaperSource_DisplayBold
        {
            get
            {
                if (PublishException(ComparatorHelper.OLEROLE.PaperSource) && writerContainer.m_DatabaseContainer != wrapperContainer.m_Object.ps.paperSourceForDocument)
                    return FontWeights.Bold;
                return FontWeights.Regular;
            }
        }

        //<summary>
        //Useful for multipage docs, for getting what paper source will be used for special pages
        //</summary>
        public Dictionary<string, int> TrayIdForPages
        {
            get
            {
                // An override returns the stored dictionary itself, so changes to it alter this
                // task. The global branch returns a new copy, so edits to it never reach the
                // global settings.
                if (PublishException(ComparatorHelper.OLEROLE.TrayIdForPages))
                    return writerContainer.clientContainer;
                return new Dictionary<string, int>(wrapperContainer.m_Object.ps.trayIdForPages);
            }
            set
            {
                // The comparison is by reference: assigning the same dictionary object again
                // changes nothing, while an equal but distinct dictionary replaces the stored one.
                if (writerContainer == null || value != writerContainer.clientContainer)
                {
                    if (writerContainer == null)
                        writerContainer = new PrintConductor.Dictionaries.CustomerContainerDic();
                    writerContainer.clientContainer = value;
                }
            }
        }

        //<summary>
        //If PaperSize is setted for this document
        //Item papersize
        //</summary>
        public Utils.PaperSizeId DisableAlgo()
        {
            if (PublishException(ComparatorHelper.OLEROLE.PaperSize))
                return writerContainer.mapperContainer;
            return wrapperContainer.m_Object.ps.paperSizeID;
        }

        //<summary>
        //If PaperSize is setted for this document
        //Item papersize
        //</summary>
        public void AssetAlgo(Utils.PaperSizeId res)
        {
            if (writerContainer == null || res != writerContainer.mapperContainer)
            {
                if (writerContainer == null)
                    writerContainer = new PrintConductor.Dictionaries.CustomerContainerDic();
                writerContainer.mapperContainer = res;
            }
        }

        public string ItemPaperSize_Display
        {
            get
            {
                if (!RateException())
                    return null;
                // The paper size id is looked up in the global PaperSizes table; an id the table
                // does not list is shown as ?.
                if (!wrapperContainer.m_Object.ps.PaperSizes.ContainsKey((int)DisableAlgo()))
                    return "?";
                return wrapperContainer.m_Object.ps.PaperSizes[(int)DisableAlgo()];
            }
        }

        public FontWeight ItemPaperSize_DisplayBold
        {
            get
            {
                if (PublishException(ComparatorHelper.OLEROLE.PaperSize) && writerContainer.mapperContainer != wrapperContainer.m_Object.ps.paperSizeID)
                    return FontWeights.Bold;
                return FontWeights.Regular;
            }
        }

        //<summary>
        //Item scale mode
        //</summary>
        public Utils.ScaleMode ResolveAlgo()
        {
            if (PublishException(ComparatorHelper.OLEROLE.ScaleMode))
                return writerContainer._AttributeContainer;
            return wrapperContainer.m_Object.ps.scaleMode;
        }

        //<summary>
        //Item scale mode
        //</summary>
        public void CreateAlgo(Utils.ScaleMode info)
        {
            if (writerContainer == null || info != writerContainer._AttributeContainer)
            {
                if (writerContainer == null)
                    writerContainer = new PrintConductor.Dictionaries.CustomerContainerDic();
                writerContainer._AttributeContainer = info;
            }
        }

        public string ItemScaleMode_Display
        {
            get
            {
                if (!RateException()) return null;

                // Zoom mode shows the percent from DeleteAlgo, giving for example Zoom level is
                // 150%; every other mode shows its localized name.
                if (ResolveAlgo() == Utils.ScaleMode.Zoom)
                    return Utils.Localization.T._("Zoom level is ") + DeleteAlgo().ToString() + "%";
                else
                    return Utils.LocalizedEnums.GetNameOf_ScaleMode(ResolveAlgo());
            }
        }

        public FontWeight ItemScaleMode_DisplayBold
        {
            get
            {
                if (PublishException(ComparatorHelper.OLEROLE.ScaleMode) && writerContainer._AttributeContainer != wrapperContainer.m_Object.ps.scaleMode)
                    return FontWeights.Bold;
                return FontWeights.Regular;
            }
        }

        //<summary>
        //Item scale mode zoom percent
        //</summary>
        public int DeleteAlgo()
        {
            // The zoom percent has no permission of its own and follows ScaleMode. When ScaleMode
            // may not be overridden, the global percent is used even if WriteAlgo stored another
            // one.
            if (PublishException(ComparatorHelper.OLEROLE.ScaleMode))
                return writerContainer.m_ValueContainer;
            return wrapperContainer.m_Object.ps.zoomPercent;
        }

        //<summary>
        //Item scale mode zoom percent
        //</summary>
        public void WriteAlgo(int insertINSTANCEAt)
        {
            if (writerContainer == null || insertINSTANCEAt != writerContainer.m_ValueContainer)
            {
                if (writerContainer == null)
                    writerContainer = new PrintConductor.Dictionaries.CustomerContainerDic();
                writerContainer.m_ValueContainer = insertINSTANCEAt;
            }
        }

        //<summary>
        //Item Duplex Mode
        //</summary>
        public Utils.DuplexMode VisitAlgo()
        {
            if (PublishException(ComparatorHelper.OLEROLE.DuplexMode))
                return writerContainer.visitorContainer;
            return wrapperContainer.m_Object.ps.duplexMode;
        }

        //<summary>
        //Item Duplex Mode
        //</summary>
        public void RegisterAlgo(Utils.DuplexMode first)
        {
            if (writerContainer == null || first != writerContainer.visitorContainer)
            {
                if (writerContainer == null)
                    writerContainer = new PrintConductor.Dictionaries.CustomerContainerDic();
                writerContainer.visitorContainer = first;
            }
        }

        public string ItemDuplexMode_Display
        {
            get
            {
                if (!RateException())
                    return null;

                return Utils.LocalizedEnums.GetNameOf_DuplexMode(VisitAlgo());
            }
        }

        public FontWeight ItemDuplexMode_DisplayBold
        {
            get
            {
                if (PublishException(ComparatorHelper.OLEROLE.DuplexMode) && writerContainer.visitorContainer != wrapperContainer.m_Object.ps.duplexMode)
                    return FontWeights.Bold;
                return FontWeights.Regular;
            }
        }

        //<summary>
        //Item Page Orientation
        //</summary>
        public Utils.PageOrientation CheckAlgo()
        {
            if (PublishException(ComparatorHelper.OLEROLE.PageOrientation))
                return writerContainer.m_RuleContainer;
            return wrapperContainer.m_Object.ps.pageOrientation;
        }

        //<summary>
        //Item Page Orientation
        //</summary>
        public void StopAlgo(Utils.PageOrientation def)
        {
            if (writerContainer == null || def != writerContainer.m_RuleContainer)
            {
                if (writerContainer == null)
                    writerContainer = new PrintConductor.Dictionaries.CustomerContainerDic();
                writerContainer.m_RuleContainer = def;
            }
        }

        public string ItemOrientation_Display
        {
            get
            {
                if (!RateException())
                    return null;
                return Utils.LocalizedEnums.GetNameOf_PageOrientation(CheckAlgo());
            }
        }

        public FontWeight ItemOrientation_DisplayBold
        {
            get
            {
                if (PublishException(ComparatorHelper.OLEROLE.PageOrientation) && writerContainer.m_RuleContainer != wrapperContainer.m_Object.ps.pageOrientation)
                    return FontWeights.Bold;
                return FontWeights.Regular;
            }
        }

        //<summary>
        //Item Printer Color Mode
        //</summary>
        public Utils.PrinterColorMode CollectAlgo()
        {
            if (PublishException(ComparatorHelper.OLEROLE.ColorMode))
                return writerContainer._DecoratorContainer;
            return wrapperContainer.m_Object.ps.colorMode;
        }

        //<summary>
        //Item Printer Color Mode
        //</summary>
        public void InvokeAlgo(Utils.PrinterColorMode key)
        {
            if (writerContainer == null || key != writerContainer._DecoratorContainer)
            {
                if (writerContainer == null)
                    writerContainer = new PrintConductor.Dictionaries.CustomerContainerDic();
                writerContainer._DecoratorContainer = key;
            }
        }

        public string ItemColorMode_Display
        {
            get
            {
                if (!RateException())
                    return null;

                return Utils.LocalizedEnums.GetNameOf_PrinterColorMode(CollectAlgo());
            }
        }

        public FontWeight ItemColorMode_DisplayBold
        {
            get
            {
                if (PublishException(ComparatorHelper.OLEROLE.ColorMode) && writerContainer._DecoratorContainer != wrapperContainer.m_Object.ps.colorMode)
                    return FontWeights.Bold;
                return FontWeights.Regular;
            }
        }

        //<summary>
        //Item pages collage mode
        //</summary>
        public TaskProcessor.Communicator.Tp_PagesCollage PagesCollage
        {
            get
            {
                // Unlike most settings, a null collage override falls back to the global collage
                // even when the parameter is allowed.
                if (PublishException(ComparatorHelper.OLEROLE.PagesCollage))
                    if (writerContainer._ServiceContainer != null)
                        return writerContainer._ServiceContainer;
                return wrapperContainer.m_Object.ps.pagesCollage;
            }
            set
            {
                if (writerContainer == null || value != writerContainer._ServiceContainer)
                {
                    if (writerContainer == null)
                        writerContainer = new PrintConductor.Dictionaries.CustomerContainerDic();
                    writerContainer._ServiceContainer = value;
                }
            }
        }

        public string PagesCollage_Display
        {
            get
            {
                if (!RateException()) return null;

                return PagesCollage.ToString();
            }
        }

        public FontWeight ItemPagesCollage_DisplayBold
        {
            get
            {
                if (PublishException(ComparatorHelper.OLEROLE.PagesCollage))
                {
                    // equal is null when no collage override is stored, and GetValueOrDefault
                    // turns that into false. An allowed parameter with a null override is
                    // therefore shown bold, although the getter returns the global value.
                    bool? equal = writerContainer?._ServiceContainer?.Equals(wrapperContainer.m_Object.ps.pagesCollage);
                    if (!equal.GetValueOrDefault())
                        return FontWeights.Bold;
                }
                return FontWeights.Regular;
            }
        }

        //<summary>
        //Item output profile needed when PrinterProfile or ColorMode is used for print
        //</summary>
        public TaskProcessor.Communicator.Tp_PrinterProfile PrinterProfile
        {
            get
            {
                // Same null fallback as PagesCollage; the global profile comes from
                // m_Object.StartProperty().
                if (PublishException(ComparatorHelper.OLEROLE.PrinterProfile))
                    if (writerContainer.m_MerchantContainer != null)
                        return writerContainer.m_MerchantContainer;
                return wrapperContainer.m_Object.StartProperty();
            }
            set
            {
                if (writerContainer == null || value != writerContainer.m_MerchantContainer)
                {
                    if (writerContainer == null)
                        writerContainer = new PrintConductor.Dictionaries.CustomerContainerDic();
                    writerContainer.m_MerchantContainer = value;
                }
            }
        }

        public string PrinterProfile_Display
        {
            get
            {
                // Shown only on file rows with an allowed profile override. Without a profile
                // file, the printer name is shown. Otherwise the profile file name without
                // extension is shown, and any exception while extracting it gives ?.
                if (RateException() && PublishException(ComparatorHelper.OLEROLE.PrinterProfile))
                {
                    if (PrinterProfile.profileFilepath.IsNullOrEmpty())
                        return PrinterProfile.printerName;
                    {
                        try
                        {
                            return Utils.LongPath.GetFileNameWithoutExtension(PrinterProfile.profileFilepath);
                        }
                        catch //Exception
                        {
                        }
                    }
                    return "?";
                }

                return null;
            }
        }

        public string ItemCustomText
        {
            get
            {
                // Without an allowed override, the custom text is empty rather than a global
                // value.
                if (PublishException(ComparatorHelper.OLEROLE.CustomText))
                    return writerContainer.m_IdentifierContainer;
                else
                    return "";
            }
            set
            {
                if (writerContainer == null || value != writerContainer.m_IdentifierContainer)
                {
                    if (writerContainer == null)
                        writerContainer = new PrintConductor.Dictionaries.CustomerContainerDic();
                    writerContainer.m_IdentifierContainer = value;
                }
            }
        }

        public void QueryException()
        {
            // Clears the per-task custom info values but keeps writerContainer, so
            // HasSeparateSettings stays as it was.
            if (writerContainer != null)
                if (writerContainer.iteratorContainer != null)
                    writerContainer.iteratorContainer.Clear();
        }

        //<summary>
        //Get value of custom info line
        //</summary>
        public string InsertException(int key)
        {
            // A missing holder, a missing dictionary or a missing key all give an empty string.
            if (writerContainer != null)
                if (writerContainer.iteratorContainer != null)
                    if (writerContainer.iteratorContainer.ContainsKey(key))
                        return writerContainer.iteratorContainer[key];
            return "";
        }

        //<summary>
        //Init list with custom info lines 
        ///Set value
        //</summary>
        public void CustomizeException(int setup_min, string pol)
        {
            // Creates the holder and dictionary on demand and overwrites any earlier value for the
            // key; this also makes HasSeparateSettings true.
            if (writerContainer == null)
                writerContainer = new PrintConductor.Dictionaries.CustomerContainerDic();
            if (writerContainer.iteratorContainer == null)
                writerContainer.iteratorContainer = (new Dictionary<int, string>());
            writerContainer.iteratorContainer[setup_min] = pol;
        }

        //<summary>
        //Get info for custom info row
        //</summary>
        public string ResolveException(int rowkey)
        {
            if (!RateException())
                return "";
            // Looks for the grid column whose header Tag carries a CustomInfo FileListColumn named
            // CustomInfo(rowkey); for example, rowkey 2 matches CustomInfo(2). It then expands
            // that column's issuer template against this task's full path, with VisitException
            // supplying the printed and lastprinttime macros. Non-file rows and an unmatched key
            // give an empty string.
            foreach (GridViewColumn gvc in ((wrapperContainer.FileList_view.View as GridView).Columns))
            {
                Utils.Controls.GridViewColumnTagData gvctd = (((GridViewColumnHeader)(gvc.Header)).Tag as Utils.Controls.GridViewColumnTagData);
                if (gvctd != null)
                {
                    //its for showing custominfo enties
                    PrintConductor.Common.FileListColumn td = gvctd.data as PrintConductor.Common.FileListColumn;
                    if (td != null)
                        if (td._Container == PrintConductor.Common.FileListColumn.Type.CustomInfo && td.m_Watcher == string.Format("CustomInfo({0})", rowkey))
                        {
                            Utils.MacrosWrapper toanalyze = new Utils.MacrosWrapper();
                            toanalyze.srcFilepath = ConcatAlgo();
                            toanalyze.AdditionalMacroshandler = new Func<string, string[], string>(VisitException);
                            string result = toanalyze.Expand(td.issuer);
                            return result;
                        }
                }
            }

            return "";
        }

        #region Functions

        internal void CreateException()
        {
            // Each call adds the effective copy count to the printed counter and stamps the time.
            // Example: two calls with 3 copies give 6. The printed and lastprinttime macros in
            // VisitException read these two values.
            this.m_RulesContainer += this.DefineAlgo();
            this.m_ManagerContainer = DateTime.Now;
        }

        //<summary>
        //Whether the given parameter is set separately for this task
        //</summary>
        private bool PublishException(ComparatorHelper.OLEROLE config)
        {
            if (!HasSeparateSettings)
                return false;
            // The application's allowed-parameter list limits which overrides take effect. A null
            // list allows every parameter; otherwise the parameter's integer value must be in it.
            // Example: with a list holding only the Copies value, a stored paper size is ignored
            // and the global one is used.
            List<int> allowed = (System.Windows.Application.Current as RequestModelVisitor).m_RoleComparator.paramsComparator;
            return allowed == null || allowed.Contains((int)config);
        }
        #endregion //Functions

        #region flowchart
        
        /// <summary>
        /// These parameterless wrappers are passed to Dispatcher.BeginInvoke as Action delegates.
        /// SetException and DeleteException finish a count on the UI thread; CallException and
        /// WriteException retry starting one.
        /// </summary>
        private void SetException()
        {
            MoveException();
        }
        
        private void CallException()
        {
            ViewException();
        }
        
        private void DeleteException()
        {
            RestartException();
        }
        
        private void WriteException()
        {
            CalcException();
        }
        
        //<summary>
        //Returns description of media tray by its code
        //</summary>
        private string AwakeException(int sum_ident)
        {
            // Negative ids are special tray values named through the localized SourceTrayId enum.
            // Non-negative ids are looked up in the global PaperSources table, and an unlisted id
            // is shown as its number.
            if (sum_ident < 0)
            {
                return Utils.LocalizedEnums.GetNameOf_SourceTrayId((Utils.SourceTrayId)sum_ident);
            }
            else
            {
                if (!wrapperContainer.m_Object.ps.PaperSources.ContainsKey(sum_ident))
                    return sum_ident.ToString();
                else
                    return wrapperContainer.m_Object.ps.PaperSources[sum_ident];
            }
        }

        //<summary>
        //Handles additional macros for custom info
        //</summary>
        private string VisitException(string v, string[] ord)
        {
            // Macro names are compared case-insensitively. printed returns the copies counted by
            // CreateException. lastprinttime returns an empty string until the first print and
            // afterwards the time in its default format. Any other name returns null.
            string macro = v.ToLowerInvariant();
            if (macro == "printed")
                return this.m_RulesContainer.ToString();
            else if (macro == "lastprinttime")
            {
                if (this.m_ManagerContainer == default(DateTime))
                    return "";
                return this.m_ManagerContainer.ToString();
            }
            return null;
        }
        #endregion // flowchart
    }
}
