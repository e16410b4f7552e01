/*
 * A bindable item with display strings, brushes, an icon, a DataTemplate, a Visibility value and
 * paired get/set methods for the print option types. Getters return null, 0, true or the type
 * default, and setters and plain methods have empty bodies, so nothing changes an instance after
 * construction. The static constructor makes the three shared setup calls, then sets up a lock
 * object, a null worker, a counter of 1 and an empty image cache. The nested Status and
 * TestsValueAttribute enums also type fields in HelperCandidate.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Printing;
using System.IO;
using System.Runtime.CompilerServices;
using System.Timers;
using System.Windows;
using System.Windows.Media;
using System.Windows.Threading;
using Microsoft.Win32;
using PrintConductor.Common;
using SharpCompress.Archive;
using TaskProcessor.Communicator;
using Utils;

namespace PrintConductor.Visitors {
    public class ReponseCandidate : INotifyPropertyChanged {
        private TestsValueAttribute _SchemaCandidate;
        private string _CallbackCandidate;
        private string _DatabaseCandidate;
        private int m_PrototypeCandidate;
        private string _FilterCandidate;
        private string m_StateCandidate;
        private int _DispatcherCandidate;
        private string _SpecificationCandidate;
        private string paramsCandidate;
        private string m_UtilsCandidate;
        private DateTime m_RequestCandidate;
        internal bool _GetterCandidate;
        internal DateTime _TemplateCandidate;
        public long m_PrinterCandidate;
        public long exceptionCandidate;
        public long _CodeCandidate;
        public long _IndexerCandidate;
        public FileType _InvocationCandidate;
        public RC regCandidate;
        public int m_ServiceCandidate;
        public int recordCandidate;
        public DateTime m_ContainerCandidate;
        /// <summary>
        /// Created once in the static constructor and readonly, so all instances share one object
        /// suitable as a lock.
        /// </summary>
        private static readonly Object proxyCandidate;
        /// <summary>
        /// Set to null by the static constructor and shared by all instances.
        /// </summary>
        private static AbortableBackgroundWorker infoCandidate;
        public Status _DicCandidate;
        private readonly Comparator _ProductCandidate;
        /// <summary>
        /// Static counter that starts at 1, not 0.
        /// </summary>
        private static int instanceCandidate;
        /// <summary>
        /// A cache keyed by string and shared by every instance; it starts empty.
        /// </summary>
        private static Dictionary<string, ImageSource> _DefinitionCandidate;
        public PrintConductor.Producers.ClassCandidate _ParamCandidate;
        /// <summary>
        /// OnPropertyChanged is empty, so bindings get no change notifications from this type.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        public virtual void OnPropertyChanged(string instance) { }
        
        [SpecialName]
        public TestsValueAttribute InsertWrapper() { return default(TestsValueAttribute); }
        [SpecialName]
        public void ExcludeWrapper(TestsValueAttribute value){}
        [SpecialName]
        public bool ComputeWrapper() { return true; }
        [SpecialName]
        public bool VerifyWrapper() { return true; }        
        [SpecialName]
        public bool CancelWrapper() { return true; }        
        /// <summary>
        /// Returns null; a WPF text binding shows an empty string for null.
        /// </summary>
        public string MailDeliveryTime_Display { get { return null; } }
        public static void VisitWrapper() { }
        private void SelectWrapper() { }
        private void SearchWrapper(object def, DoWorkEventArgs caller) { }
        public string Pages_Display { get { return null; } }
        private string InitWrapper() { return null; }
        public SolidColorBrush Pages_Color { get { return null; } }
        /// <summary>
        /// These constructors ignore their arguments, so every field keeps its default value.
        /// </summary>
        public ReponseCandidate(FileType res, LongFileInfo selection, int number) { }
        public ReponseCandidate(FileType spec, Utils.Archive.Entry cont) { }
        protected ReponseCandidate() { }
        /// <summary>
        /// Both factories return null, so callers must check before use.
        /// </summary>
        public static ReponseCandidate ForgotWrapper() { return null; }
        public static ReponseCandidate TestWrapper(string def) { return null; }
        public void PublishWrapper(string asset) { }        
        public string Name { get { return null; } set { } }
        public SolidColorBrush NameColor { get { return null; } }
        public string Type { get { return null; } set { } }
        public string Size { get { return null; } set { } }
        /// <summary>
        /// The getter returns DateTime.MinValue and the setter discards the value, so Date_Display
        /// has nothing to format.
        /// </summary>
        public DateTime Date { get { return default(DateTime); } set { } }
        public string Date_Display { get { return null; } }
        public string Path { get { return null; } set { } }
        [SpecialName]
        public int CollectWrapper() { return 0; }
        [SpecialName]
        public void ValidateWrapper(int offset_last){}
        [SpecialName]
        public string MapWrapper() { return null; }        
        [SpecialName]
        public void SetupWrapper(string instance){}
        public string Archive { get { return null; } set { } }
        [SpecialName]
        public int InvokeWrapper() { return 0; }
        [SpecialName]
        public string ManageWrapper() { return null; }
        public string GetFolderPathСonsideringArchive { get { return null; } }
        public DataTemplate StatusImagePath { get { return null; } }
        public string ErrorText { get { return null; } }
        public string ErrorRowHeight { get { return null; } }
        /// <summary>
        /// default(Visibility) is Visible (0), so the error-details button would show.
        /// </summary>
        public Visibility ErrorDetailsBtnVisibility { get { return default(Visibility); } }
        public ImageSource FileIconImagePath { get { return null; } }
        /// <summary>
        /// Always true, so any check on it takes the separate-settings branch.
        /// </summary>
        public Boolean HasSeparateSettings { get { return true; } }
        [SpecialName]
        public int RevertWrapper() { return 0; }
        [SpecialName]
        public void PostPredicate(int max_reference){}
        public string ItemCopies_Display { get { return null; } }
        [SpecialName]
        public string CheckPredicate() { return null; }        
        [SpecialName]
        public void MovePredicate(string config){}
        public string ItemPageRange_Display { get { return null; } }
        [SpecialName]
        public SourceTrayId GetPredicate() { return default(SourceTrayId); }
        [SpecialName]
        public void DefinePredicate(SourceTrayId res){}
        public string ItemPaperSource_Display { get { return null; } }
        /// <summary>
        /// The getter returns null and the setter discards the value, so no tray mapping is kept.
        /// </summary>
        public Dictionary<string, int> TrayIdForPages { get { return null; } set { } }
        [SpecialName]
        public PaperSizeId RatePredicate() { return default(PaperSizeId); }
        [SpecialName]
        public void ConnectPredicate(PaperSizeId asset){}
        public string ItemPaperSize_Display { get { return null; } }
        [SpecialName]
        public ScaleMode SearchPredicate() { return default(ScaleMode); }
        [SpecialName]
        public void InitPredicate(ScaleMode ident){}
        public string ItemScaleMode_Display { get { return null; } }
        [SpecialName]
        public int PublishPredicate() { return 0; }        
        [SpecialName]
        public void FlushPredicate(int instance_Z){}
        [SpecialName]
        public DuplexMode LoginPredicate() { return default(DuplexMode); }        
        [SpecialName]
        public void CallPredicate(DuplexMode mode){}        
        public string ItemDuplexMode_Display { get { return null; } }
        [SpecialName]
        public PageOrientation IncludePredicate() { return default(PageOrientation); }        
        [SpecialName]
        public void ViewPredicate(PageOrientation first){}
        public string ItemOrientation_Display { get { return null; } }
        [SpecialName]
        public PrinterColorMode ExcludePredicate() { return default(PrinterColorMode); }        
        [SpecialName]
        public void SetPredicate(PrinterColorMode last){}
        public string ItemColorMode_Display { get { return null; } }
        /// <summary>
        /// PagesCollage always reads as null whatever is assigned.
        /// </summary>
        public Tp_PagesCollage PagesCollage { get { return null; } set { } }
        public string PagesCollage_Display { get { return null; } }
        public string ItemCustomText { get { return null; } set { } }
        public void FlushWrapper() { }        
        /// <summary>
        /// Returns null for any index.
        /// </summary>
        public string CompareWrapper(int next_value) { return null; }
        public void LoginWrapper(int ID_i, string cont) { }
        public string CallWrapper(int ident) { return null; }
        
        internal void CreateWrapper() { }
        
        /// <summary>
        /// Runs once before first use: the three setup calls come first, then the static fields are
        /// set in declaration order.
        /// </summary>
        static ReponseCandidate() {
            PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
            PrintConductor.Licensing.StubCandidateLicense.FlushStrategy();
            PrintConductor.Common.FactoryMethod.AddGlobal();
            proxyCandidate = new Object();
            infoCandidate = null;
            instanceCandidate = 1;
            _DefinitionCandidate = new Dictionary<string, ImageSource>();
        }
        
        private void DisableWrapper() { }
        private void IncludeWrapper() { }
        private string ViewWrapper(int firstX) { return null; }
        private string EnableWrapper(string text, string cont) { return null; }
        
        /// <summary>
        /// Private singleton holder, made the same way as in CandidateQueueBridge: the setup calls,
        /// then the one _ObjectQueue instance.
        /// </summary>
        [Serializable]
        private sealed class InterceptorPredicateImporter {            
            public static readonly InterceptorPredicateImporter _ObjectQueue;
            public static Func<DependencyObject, bool> m_ClassQueue;

            static InterceptorPredicateImporter() {
                PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
            	PrintConductor.Licensing.StubCandidateLicense.FlushStrategy();
            	PrintConductor.Common.FactoryMethod.AddGlobal();
                _ObjectQueue = new InterceptorPredicateImporter();            
            }     
            public InterceptorPredicateImporter() { }
            /// <summary>
            /// Returns true for every element, including null.
            /// </summary>
            internal bool StartSystem(DependencyObject element) {
                return true;
            }
        }
        
        /// <summary>
        /// Members are numbered 0 to 4 in order, so an unset Status is Waiting.
        /// </summary>
        public enum Status {
            Waiting,
            Running,
            Paused,
            Error,
            Completed
        }
        
        /// <summary>
        /// Only Pause is named, and it is explicitly 1, which leaves 0 unnamed.
        /// </summary>
        public enum TestsValueAttribute
        {
            Pause = 1
        }        
    }
}
