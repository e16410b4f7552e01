/*
 * Models one item in a print list for WPF binding: a file's type, name, size, date and path, its
 * per-item print settings (copies, page range, tray, paper size, scale, duplex, orientation,
 * color, collage, profile) and read-only display values for each. As written, most getters return
 * null, false-free constants or defaults, and most setters and methods discard their input; only
 * PagesCollage and PrinterProfile store what is set. The static constructor runs a fixed sequence
 * of RepositoryConfiguration and DatabaseReaderAdapter calls before any static data is filled in.
 * Every member is marked NoInlining, so each stays a separate call at run time.
 */
namespace PrintConductor.Consumers
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.IO;
    using System.Runtime.CompilerServices;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;
    using global::PrintConductor;
    using global::PrintConductor.Adapter;
    using global::PrintConductor.Common;
    using global::PrintConductor.Rules;
    using global::PrintConductor.Roles;
    using TaskProcessor;
    using TaskProcessor.Communicator;
    using Utils;

    /// <summary>
    /// CollectionReaderAdapter treats all instances of this type as equal, so they collapse to one
    /// item in any collection keyed with that comparer.
    /// </summary>
    public class RegistryStubConsumer : INotifyPropertyChanged
    {
        private PropertyChangedEventHandler cf;
        private AccountPolicyName wrapperStub;
        private string mapperStub;
        private string m_ParamsStub;
        private int visitorStub;
        private string _ParameterStub;
        private string _DatabaseStub;
        private int _CreatorStub;
        private string pageStub;
        private string m_FactoryStub;
        private string m_ExceptionStub;
        private DateTime interpreterStub;
        /// <summary>
        /// These internal and public fields can be written directly by any caller, without passing
        /// through a property and without raising PropertyChanged.
        /// </summary>
        internal bool descriptorStub;
        internal DateTime _RuleStub;
        public long repositoryStub;
        public long _RegistryStub;
        public long clientStub;
        public long contextStub;
        public FileType _AccountStub;
        public RC m_WriterStub;
        public int m_InstanceStub;
        public DateTime _SetterStub;
        public int m_PropertyStub;
        public int _RequestStub;
        /// <summary>
        /// Static readonly, so its single assignment sits in the static constructor.
        /// </summary>
        private static readonly object m_ExpressionStub;
        /// <summary>
        /// Shared by every instance; the static constructor sets it to null.
        /// </summary>
        private static AbortableBackgroundWorker messageStub;
        public Status broadcasterStub;
        /// <summary>
        /// Both accessors have empty bodies, so a handler passed to += or -= is dropped and
        /// subscribers are never called.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            add
            {
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            remove
            {
            }
        }
        /// <summary>
        /// Readonly, so only a constructor or initializer may assign it; none of the constructors
        /// here do.
        /// </summary>
        private readonly Reponse m_ComposerStub;
        /// <summary>
        /// Static, so one value is shared by all instances; the static constructor starts it at 1.
        /// </summary>
        private static int m_AuthenticationStub;
        /// <summary>
        /// A static map from string keys to images, shared by all instances and created empty in
        /// the static constructor.
        /// </summary>
        private static Dictionary<string, ImageSource> resolverStub;
        public RepositoryStubConsumer _ThreadStub;

        /// <summary>
        /// Integer values run from Waiting = 0 to Completed = 4, so default(Status) and a fresh
        /// broadcasterStub field are both Waiting.
        /// </summary>
        public enum Status : int
        {
            Waiting = 0,
            Running = 1,
            Paused = 2,
            Error = 3,
            Completed = 4
        }

        /// <summary>
        /// Pause is the only named member. Its value is 1, so default(AccountPolicyName), which is
        /// 0, matches no name.
        /// </summary>
        public enum AccountPolicyName : int
        {
            Pause = 1
        }

        /// <summary>
        /// Virtual with an empty body, so a derived class can override it to raise notifications.
        /// The base version does nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual void OnPropertyChanged(string propertyName)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public AccountPolicyName InvokeAttribute()
        {
            // Returns 0, not Pause. For example, InvokeAttribute() == AccountPolicyName.Pause is
            // false.
            return default(AccountPolicyName);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void CancelAttribute(AccountPolicyName task)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool PushAttribute()
        {
            // Reports true on every call, whatever the object's state.
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool ConnectAttribute()
        {
            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool ResolveAttribute()
        {
            return true;
        }

        /// <summary>
        /// Display getters here return null, so a bound TextBlock shows nothing.
        /// </summary>
        public string MailDeliveryTime_Display
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Static, so it can be called without an instance; the body is empty.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void PopAttribute()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void InitAttribute()
        {
        }

        /// <summary>
        /// The (object, DoWorkEventArgs) shape fits a BackgroundWorker.DoWork handler. The body is
        /// empty.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private void TestAttribute(object task, DoWorkEventArgs ord)
        {
        }

        public string Pages_Display
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string InsertAttribute()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void SelectAttribute()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void PublishAttribute(object instance, DoWorkEventArgs attr)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private string RunAttribute()
        {
            return null;
        }

        public string Attachments_Display
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Returns null, so a brush binding falls back to the target's default.
        /// </summary>
        public SolidColorBrush Pages_Color
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        /// <summary>
        /// The body is empty, so none of the three arguments is kept.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public RegistryStubConsumer(FileType ident, LongFileInfo visitor, int start_third)
        {
        }

        /// <summary>
        /// Delegates to the three-argument constructor with a null LongFileInfo and 0. The cast
        /// gives the null literal the right type for that overload. The Entry argument is not
        /// passed on.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public RegistryStubConsumer(FileType param, Utils.Archive.Entry reg)
            : this(param, (LongFileInfo)null, 0)
        {
        }

        /// <summary>
        /// Protected, so only derived types can create an instance without arguments.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        protected RegistryStubConsumer()
        {
        }

        /// <summary>
        /// Both static factory methods return null, so callers must check for null before use.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static RegistryStubConsumer PrepareAttribute()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static RegistryStubConsumer InterruptAttribute(string task)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void CollectAttribute(string info)
        {
        }

        /// <summary>
        /// The setter discards its value, so Name reads back as null even right after it is
        /// assigned.
        /// </summary>
        public string Name
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }

        public SolidColorBrush NameColor
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Like Name, Type and Size have setters that store nothing and getters that return null.
        /// </summary>
        public string Type
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }

        public string Size
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }

        /// <summary>
        /// The getter returns default(DateTime), which is DateTime.MinValue, whatever was set.
        /// </summary>
        public DateTime Date
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return default(DateTime);
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }

        public string Date_Display
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Returns null, so string operations on Path need a null check.
        /// </summary>
        public string Path
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }

        /// <summary>
        /// Returns 0 on every call.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public int UpdateAttribute()
        {
            return 0;
        }

        /// <summary>
        /// The idx_setup argument is ignored.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void ResetAttribute(int idx_setup)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string FillAttribute()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void CompareAttribute(string v)
        {
        }

        /// <summary>
        /// Archive behaves like Name: assignments are dropped and reads give null.
        /// </summary>
        public string Archive
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }

        /// <summary>
        /// VerifyAttribute returns 0 and CheckAttribute returns null on every call.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public int VerifyAttribute()
        {
            return 0;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string CheckAttribute()
        {
            return null;
        }

        /// <summary>
        /// Returns null for every item, archived or not.
        /// </summary>
        public string GetFolderPathСonsideringArchive
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Despite the name, the type is DataTemplate, and the getter returns null.
        /// </summary>
        public DataTemplate StatusImagePath
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        public string ErrorText
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        public string ErrorRowHeight
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        /// <summary>
        /// default(Visibility) is Visibility.Visible (enum value 0), so the button stays shown for
        /// every item.
        /// </summary>
        public Visibility ErrorDetailsBtnVisibility
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return default(Visibility);
            }
        }

        public ImageSource FileIconImagePath
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Always true, so a trigger or converter bound to it takes the same branch for every item.
        /// </summary>
        public bool HasSeparateSettings
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return true;
            }
        }

        /// <summary>
        /// The getter and setter pairs below work the same way: the read method returns 0, null or
        /// the enum default, and the write method ignores its argument. A value written with
        /// SetValue, for example 3, is not returned by ForgotValue, which still gives 0.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public int ForgotValue()
        {
            return 0;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void SetValue(int reference)
        {
        }

        public string ItemCopies_Display
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Each *_DisplayBold property returns default(FontWeight), the same for every item.
        /// </summary>
        public FontWeight ItemCopies_DisplayBold
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return default(FontWeight);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string CountValue()
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void AssetValue(string init)
        {
        }

        public string ItemPageRange_Display
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        public FontWeight ItemPageRange_DisplayBold
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return default(FontWeight);
            }
        }

        /// <summary>
        /// Returns default(SourceTrayId), the enum's zero value.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public SourceTrayId InitValue()
        {
            return default(SourceTrayId);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void TestValue(SourceTrayId value)
        {
        }

        public string ItemPaperSource_Display
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        public FontWeight ItemPaperSource_DisplayBold
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return default(FontWeight);
            }
        }

        /// <summary>
        /// The setter drops the dictionary and the getter returns null, so callers must not index
        /// the result directly.
        /// </summary>
        public Dictionary<string, int> TrayIdForPages
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }

        /// <summary>
        /// Returns default(PaperSizeId), the enum's zero value.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public PaperSizeId InterruptValue()
        {
            return default(PaperSizeId);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void CollectValue(PaperSizeId task)
        {
        }

        public string ItemPaperSize_Display
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        public FontWeight ItemPaperSize_DisplayBold
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return default(FontWeight);
            }
        }

        /// <summary>
        /// Returns default(ScaleMode); EnableValue ignores its argument.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public ScaleMode CalculateValue()
        {
            return default(ScaleMode);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void EnableValue(ScaleMode value)
        {
        }

        public string ItemScaleMode_Display
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        public FontWeight ItemScaleMode_DisplayBold
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return default(FontWeight);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public int ChangeValue()
        {
            return 0;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void WriteValue(int item)
        {
        }

        /// <summary>
        /// Returns default(DuplexMode), the zero value, for every item.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public DuplexMode StartValue()
        {
            return default(DuplexMode);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void InvokeValue(DuplexMode res)
        {
        }

        public string ItemDuplexMode_Display
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        public FontWeight ItemDuplexMode_DisplayBold
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return default(FontWeight);
            }
        }

        /// <summary>
        /// Returns default(PageOrientation).
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public PageOrientation ExcludeValue()
        {
            return default(PageOrientation);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void ConnectValue(PageOrientation spec)
        {
        }

        public string ItemOrientation_Display
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        public FontWeight ItemOrientation_DisplayBold
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return default(FontWeight);
            }
        }

        /// <summary>
        /// Returns default(PrinterColorMode); StopValue ignores its argument.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public PrinterColorMode RateValue()
        {
            return default(PrinterColorMode);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void StopValue(PrinterColorMode def)
        {
        }

        public string ItemColorMode_Display
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        public FontWeight ItemColorMode_DisplayBold
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return default(FontWeight);
            }
        }

        /// <summary>
        /// An auto-property with a compiler-generated backing field, so unlike most properties here
        /// it returns what was last set. It starts at the type's default.
        /// </summary>
        public Tp_PagesCollage PagesCollage
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }

        public string PagesCollage_Display
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        public FontWeight ItemPagesCollage_DisplayBold
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return default(FontWeight);
            }
        }

        /// <summary>
        /// Also an auto-property, so it keeps the assigned profile. Its _Display companion still
        /// returns null.
        /// </summary>
        public Tp_PrinterProfile PrinterProfile
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get;
            [MethodImpl(MethodImplOptions.NoInlining)]
            set;
        }

        public string PrinterProfile_Display
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Assignments are dropped, so reads always give null.
        /// </summary>
        public string ItemCustomText
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return null;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
            }
        }

        /// <summary>
        /// The body is empty.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void ReflectAttribute()
        {
        }

        /// <summary>
        /// The int argument is ignored and the result is null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetAttribute(int startasset)
        {
            return null;
        }

        /// <summary>
        /// Both arguments are ignored.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void LogoutAttribute(int maxinfo, string result)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string CalculateAttribute(int value)
        {
            return null;
        }

        /// <summary>
        /// Internal, so it can be called only from inside this assembly.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void EnableAttribute()
        {
        }

        /// <summary>
        /// Returns true for any TemplateReader, null included.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private bool ListAttribute(StructStatus.TemplateReader last)
        {
            return true;
        }

        /// <summary>
        /// The CLR runs this once, before the first instance is created or any static member is
        /// used. The external calls come first and the static fields are filled after them, so a
        /// failure in any call leaves the type unusable and later uses throw
        /// TypeInitializationException.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        static RegistryStubConsumer()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
            RepositoryConfiguration.PopWatcher();
            DatabaseReaderAdapter.IncludeSystem();
            // A fresh object. Because the field is readonly, this is its only value.
            m_ExpressionStub = new object();
            // Explicitly sets the shared worker to null.
            messageStub = null;
            // Starts the shared counter at 1 rather than the default 0.
            m_AuthenticationStub = 1;
            // An empty dictionary, so lookups miss until entries are added.
            resolverStub = new Dictionary<string, ImageSource>();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void OrderAttribute()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void CloneAttribute()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void ChangeAttribute()
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private void WriteAttribute()
        {
        }

        /// <summary>
        /// The paramID argument is ignored and the result is null.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private string ValidateAttribute(int paramID)
        {
            return null;
        }

        /// <summary>
        /// Neither argument is read, and null is returned even for a null array.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        private string StartAttribute(string config, string[] counter)
        {
            return null;
        }

        /// <summary>
        /// Serializable and sealed, with a single shared instance held in m_CallbackReader.
        /// </summary>
        [Serializable]
        private sealed class ModelReader
        {
            /// <summary>
            /// Created once in the static constructor; readonly, so every use sees the same object.
            /// </summary>
            public static readonly ModelReader m_CallbackReader;

            /// <summary>
            /// Both Func fields are static and are not set by the static constructor, so each
            /// starts as null until assigned.
            /// </summary>
            public static Func<DependencyObject, bool> _WatcherReader;

            public static Func<DependencyObject, bool> m_ConsumerReader;

            /// <summary>
            /// Runs the same four setup calls as the outer static constructor, in the same order,
            /// before the shared instance is created.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            static ModelReader()
            {
                RepositoryConfiguration.PrepareWatcher();
                RepositoryConfiguration.DeleteWatcher();
                RepositoryConfiguration.PopWatcher();
                DatabaseReaderAdapter.IncludeSystem();
                m_CallbackReader = new ModelReader();
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            public ModelReader()
            {
            }

            /// <summary>
            /// Returns true for any DependencyObject. The signature matches
            /// Func&lt;DependencyObject, bool&gt;, the type of the two static fields.
            /// </summary>
            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool DestroyProduct(DependencyObject x)
            {
                return true;
            }

            [MethodImpl(MethodImplOptions.NoInlining)]
            internal bool PrintProduct(DependencyObject x)
            {
                // Also returns true for any argument, null included.
                return true;
            }
        }
    }
}
