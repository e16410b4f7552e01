/*
 * Item model derived from InfoImporter that exposes display strings, brushes, font weights and
 * per-item settings as getter/setter pairs and properties. Most members return null, zero, true or
 * the type default, and most setters and setter-style methods ignore their argument, so a value
 * written is not read back. AdditionalWatermarks, PagesCollage and PrinterProfile are the
 * exceptions: they read and write fields on m_ParamsVisitor, so that object must be assigned
 * before those three are used. The static constructor runs three external calls and then sets two
 * statics shared by all instances.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Media;
using PrintConductor.Models;
using PrintConductor.Structs;
using TaskProcessor.Communicator;
using Utils;
using Utils.Bridges;
using Utils.Dictionaries;
using Utils.Records;

namespace PrintConductor.Expressions
{
    /// <summary>
    /// Overrides five InfoImporter members: CanGetFileInfo, Propagate, PropertyToString, GetInfo
    /// and GetListView. The constructors set the inherited m_ItemType and, in one case,
    /// m_ValueType.
    /// </summary>
    public class ObjectProxyExpression : InfoImporter
    {
        private ClientSerializer reponseVisitor;
        private string _RequestVisitor;
        private string authenticationVisitor;
        private int printerVisitor;
        private string _ManagerVisitor;
        private string _ConfigVisitor;
        private int m_TaskVisitor;
        private string _RefVisitor;
        private string m_ComposerVisitor;
        private string m_MethodVisitor;
        internal bool getterVisitor;
        public long _CustomerVisitor;
        public long _ComparatorVisitor;
        public long descriptorVisitor;
        public long m_WrapperVisitor;
        public FileType parserVisitor;
        public RC algoVisitor;
        public int _FilterVisitor;
        public int m_SetterVisitor;
        public int m_MerchantVisitor;
        public Dictionary<string, string> mockVisitor;
        public Status m_StubVisitor;
        private readonly PrintConductor.Readers.Info _AnnotationVisitor;
        /// <summary>
        /// Static, so it is shared by every instance; the static constructor sets it to 1.
        /// </summary>
        private static int _EventVisitor;
        private bool _ContainerVisitor;
        /// <summary>
        /// A single string-to-ImageSource map for the whole type, created once in the static
        /// constructor. Every instance sees the same dictionary.
        /// </summary>
        private static readonly Dictionary<string, ImageSource> m_ProcessVisitor;
        /// <summary>
        /// The class never assigns this public field, so callers must set it. AdditionalWatermarks,
        /// PagesCollage and PrinterProfile dereference it and throw NullReferenceException while it
        /// is null. Instances that share one object also share those three values.
        /// </summary>
        public ResolverImporterDic m_ParamsVisitor;

        /// <summary>
        /// Runs once per app domain, before first use of the type. The three external calls run in
        /// the order written, and only then are _EventVisitor and m_ProcessVisitor set.
        /// </summary>
        static ObjectProxyExpression()
        {
            IssuerHelperRecord.RunProperty();
            IssuerHelperRecord.ListProperty();
            CreatorProxy.CompareEvent();
            _EventVisitor = 1;
            m_ProcessVisitor = new Dictionary<string, ImageSource>();
        }

        /// <summary>
        /// Pause = 1 is the only named member, so default(ClientSerializer) is 0 and matches no
        /// named value.
        /// </summary>
        public enum ClientSerializer { Pause = 1 }

        /// <summary>
        /// The values run from Waiting = 0 to Completed = 4, so an unset Status, such as
        /// m_StubVisitor on a new instance, reads as Waiting.
        /// </summary>
        public enum Status { Waiting, Running, Paused, Error, Completed }

        /// <summary>
        /// Returns null on every call, so callers must check the result before using it.
        /// </summary>
        public static ObjectProxyExpression RemoveCollection()
        {
            return null;
        }

        /// <summary>
        /// The spec argument is not read, and the result is null for any input, including null or
        /// an empty string.
        /// </summary>
        public static ObjectProxyExpression ConnectCollection(string spec)
        {
            return null;
        }

        /// <summary>
        /// Returns 0, not Pause, and does not reflect anything passed to OrderCollection.
        /// </summary>
        public ClientSerializer PostCollection()
        {
            return default(ClientSerializer);
        }

        public void OrderCollection(ClientSerializer def)
        {
        }

        /// <summary>
        /// Returns true unconditionally, as do EnableCollection and CloneCollection below.
        /// </summary>
        public bool LogoutCollection()
        {
            return true;
        }

        public bool EnableCollection()
        {
            return true;
        }

        public bool CloneCollection()
        {
            return true;
        }

        /// <summary>
        /// The paired _Display/_Color properties for pages, attachments and delivery time return
        /// null for every item.
        /// </summary>
        public string Pages_Display
        {
            get { return null; }
        }

        public SolidColorBrush Pages_Color
        {
            get
            {
                return null;
            }
        }

        public string Attachments_Display
        {
            get { return null; }
        }

        public SolidColorBrush Attachments_Color
        {
            get
            {
                return null;
            }
        }

        public string MailDeliveryTime_Display
        {
            get { return null; }
        }

        public SolidColorBrush MailDeliveryTime_Color
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// The key and template arguments are ignored: m_ItemType becomes FileType.Job even if key
        /// names another type. ivk is kept in m_ValueType.
        /// </summary>
        public ObjectProxyExpression(FileType key, LongFileInfo ivk, int template)
        {
            m_ItemType = FileType.Job;
            m_ValueType = ivk;
            TrayIdForPages = new Dictionary<string, int>();
        }

        /// <summary>
        /// Unlike the other public constructor, this one takes m_ItemType from key and does not set
        /// m_ValueType; ivk is ignored.
        /// </summary>
        public ObjectProxyExpression(FileType key, Archive.Entry ivk)
        {
            m_ItemType = key;
            TrayIdForPages = new Dictionary<string, int>();
        }

        /// <summary>
        /// Parameterless and protected, so only derived types can use it. It sets neither
        /// m_ItemType nor m_ValueType.
        /// </summary>
        protected ObjectProxyExpression()
        {
            TrayIdForPages = new Dictionary<string, int>();
        }

        /// <summary>
        /// The text argument is discarded.
        /// </summary>
        public void VisitCollection(string text)
        {
        }

        public SolidColorBrush RowBackgroundColor
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// The setters of Name, Type, Size, Date and Path discard the value. Their getters return
        /// null, or DateTime's default for Date.
        /// </summary>
        public string Name
        {
            get
            {
                return null;
            }
            set { }
        }

        public SolidColorBrush NameColor
        {
            get
            {
                return null;
            }
        }

        public string Type
        {
            get
            {
                return null;
            }
            set { }
        }

        public string Size
        {
            get
            {
                return null;
            }
            set { }
        }

        public DateTime Date
        {
            get
            {
                return default(DateTime);
            }
            set { }
        }

        /// <summary>
        /// Returns null whatever Date holds.
        /// </summary>
        public string Date_Display
        {
            get
            {
                return null;
            }
        }

        public string Path
        {
            get
            {
                return null;
            }
            set { }
        }

        /// <summary>
        /// Always 0; DefineValue ignores its argument, so a value set through it is not returned
        /// here.
        /// </summary>
        public int SelectValue()
        {
            return 0;
        }

        public void DefineValue(int info)
        {
        }

        /// <summary>
        /// Returns null; StartValue below does not change that.
        /// </summary>
        public string QueryValue()
        {
            return null;
        }

        public void StartValue(string ident)
        {
        }

        /// <summary>
        /// The setter discards the value and the getter returns null.
        /// </summary>
        public string Archive
        {
            get
            {
                return null;
            }

            set
            {
            }
        }

        public int CreateValue()
        {
            return 0;
        }

        public string ReflectValue
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Returns null for every item.
        /// </summary>
        public string GetFolderPathСonsideringArchive
        {
            get
            {
                return null;
            }
        }

        public DataTemplate StatusImagePath
        {
            get
            {
                return null;
            }
        }

        public string ErrorText
        {
            get
            {
                return null;
            }
        }

        public string ErrorRowHeight
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// default(Visibility) is Visibility.Visible, so the details button is reported as visible
        /// for every item, including items whose ErrorText is null.
        /// </summary>
        public Visibility ErrorDetailsBtnVisibility
        {
            get
            {
                return default(Visibility);
            }
        }

        public ImageSource FileIconImagePath
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// The getter returns true for every instance. The attribute lets nullable analysis treat
        /// separateSettings as non-null wherever callers test this property as true.
        /// </summary>
        [MemberNotNullWhen(true, "separateSettings")]
        public bool HasSeparateSettings
        {
            [MemberNotNullWhen(true, "separateSettings")]
            get
            {
                return true;
            }
        }

        /// <summary>
        /// Returns 0; FlushValue ignores its argument.
        /// </summary>
        public int InsertValue()
        {
            return 0;
        }

        public void FlushValue(int infooffset)
        {
        }


        public string ItemCopies_Display
        {
            get { return null; }
        }

        /// <summary>
        /// This and the other _DisplayBold properties return FontWeight's default value, so every
        /// item gets the same weight.
        /// </summary>
        public FontWeight ItemCopies_DisplayBold
        {
            get
            {
                return default(FontWeight);
            }
        }


        /// <summary>
        /// Despite its name this is a property; it reads null and ignores writes.
        /// </summary>
        public string DeleteValue
        {
            get { return null; }
            set { }
        }

        public string ItemPageRange_Display
        {
            get
            {
                return null;
            }
        }

        public FontWeight ItemPageRange_DisplayBold
        {
            get
            {
                return default(FontWeight);
            }
        }

        /// <summary>
        /// Returns SourceTrayId's default; AwakeValue does not change it.
        /// </summary>
        public SourceTrayId LoginValue()
        {
            return default(SourceTrayId);
        }

        public void AwakeValue(SourceTrayId key)
        {
        }

        public string ItemPaperSource_Display
        {
            get
            {
                return null;
            }
        }

        public FontWeight ItemPaperSource_DisplayBold
        {
            get
            {
                return default(FontWeight);
            }
        }

        /// <summary>
        /// Each constructor assigns a new dictionary here, but the setter discards it and the
        /// getter returns null, so TrayIdForPages is null after construction.
        /// </summary>
        public Dictionary<String, int> TrayIdForPages
        {
            get { return null; }
            set { }
        }

        /// <summary>
        /// Returns PaperSizeId's default; FindValue ignores the size passed in.
        /// </summary>
        public PaperSizeId CountValue()
        {
            return default(PaperSizeId);
        }

        public void FindValue(PaperSizeId paperSize)
        {
        }


        public string ItemPaperSize_Display
        {
            get
            {
                return null;
            }
        }

        public FontWeight ItemPaperSize_DisplayBold
        {
            get
            {
                return default(FontWeight);
            }
        }

        /// <summary>
        /// ChangeValue returns ScaleMode's default whatever InterruptValue was given. The same
        /// holds for AddValue/PostValue (0), PrepareValue/LogoutValue, CloneValue/CallValue,
        /// RevertValue/ManageSchema and InstantiateSchema/SearchSchema.
        /// </summary>
        public ScaleMode ChangeValue()
        {
            return default(ScaleMode);
        }

        public void InterruptValue(ScaleMode param)
        {
        }

        public string ItemScaleMode_Display
        {
            get
            {
                return null;
            }
        }

        public FontWeight ItemScaleMode_DisplayBold
        {
            get
            {
                return default(FontWeight);
            }
        }

        public int AddValue()
        {
            return 0;
        }

        public void PostValue(int columninstance)
        {
        }

        public CollationMode PrepareValue()
        {
            return default(CollationMode);
        }

        public void LogoutValue(CollationMode v)
        {
        }

        public string ItemCollation_Display
        {
            get
            {
                return null;
            }
        }

        public FontWeight ItemCollation_DisplayBold
        {
            get
            {
                return default(FontWeight);
            }
        }

        public DuplexMode CloneValue()
        {
            return default(DuplexMode);
        }

        public void CallValue(DuplexMode init)
        {
        }

        public string ItemDuplexMode_Display
        {
            get
            {
                return null;
            }
        }

        public FontWeight ItemDuplexMode_DisplayBold
        {
            get
            {
                return default(FontWeight);
            }
        }

        public PageOrientation RevertValue()
        {
            return default(PageOrientation);
        }

        public void ManageSchema(PageOrientation ident)
        {
        }

        public string ItemOrientation_Display
        {
            get
            {
                return null;
            }
        }

        public FontWeight ItemOrientation_DisplayBold
        {
            get
            {
                return default(FontWeight);
            }
        }

        public PrinterColorMode InstantiateSchema()
        {
            return default(PrinterColorMode);
        }

        public void SearchSchema(PrinterColorMode asset)
        {
        }

        public string ItemColorMode_Display
        {
            get
            {
                return null;
            }
        }

        public FontWeight ItemColorMode_DisplayBold
        {
            get
            {
                return default(FontWeight);
            }
        }

        /// <summary>
        /// Reads tagADVF's default and ignores writes, unlike AdditionalWatermarks below, which is
        /// stored.
        /// </summary>
        public ResolverImporterDic.tagADVF AdditionalWatermarkMode
        {
            get
            {
                return default(ResolverImporterDic.tagADVF);
            }

            set
            {
            }
        }

        /// <summary>
        /// Reads and writes m_ParamsVisitor.m_FilterSerializer directly, so a value set here is
        /// visible to any other holder of the same m_ParamsVisitor object.
        /// </summary>
        public Tp_WatermarkList AdditionalWatermarks
        {
            get
            {
                return m_ParamsVisitor.m_FilterSerializer;
            }

            set
            {
                m_ParamsVisitor.m_FilterSerializer = value;
            }
        }

        /// <summary>
        /// Backed by m_ParamsVisitor.m_DescriptorSerializer; PagesCollage_Display does not read it
        /// and returns null.
        /// </summary>
        public Tp_PagesCollage PagesCollage
        {
            get
            {
                return m_ParamsVisitor.m_DescriptorSerializer;
            }

            set
            {
                m_ParamsVisitor.m_DescriptorSerializer = value;
            }
        }

        public string PagesCollage_Display
        {
            get
            {
                return null;
            }
        }

        public FontWeight ItemPagesCollage_DisplayBold
        {
            get
            {
                return default(FontWeight);
            }
        }

        /// <summary>
        /// Backed by m_ParamsVisitor.m_VisitorSerializer, with the same precondition that
        /// m_ParamsVisitor is non-null.
        /// </summary>
        public Tp_PrinterProfile PrinterProfile
        {
            get
            {
                return m_ParamsVisitor.m_VisitorSerializer;
            }

            set
            {
                m_ParamsVisitor.m_VisitorSerializer = value;
            }
        }

        public string PrinterProfile_Display
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Reads null and ignores writes.
        /// </summary>
        public string ItemCustomText
        {
            get
            {
                return null;
            }

            set
            {
            }
        }

        public void PrintCollection()
        {
        }

        /// <summary>
        /// Returns null for any index, including negative or out-of-range ones; TestCollection
        /// behaves the same way.
        /// </summary>
        public string CountCollection(int idx_param)
        {
            return null;
        }

        /// <summary>
        /// Both arguments are discarded.
        /// </summary>
        public void FindCollection(int nextlast, string vis)
        {
        }

        /// <summary>
        /// Returns true for any input; InterruptCollection below does the same.
        /// </summary>
        private bool InvokeCollection(string def)
        {
            return true;
        }

        /// <summary>
        /// The dictionary is neither read nor stored, so mockVisitor is not changed.
        /// </summary>
        internal void DisableCollection(Dictionary<string, string> msg)
        {
        }

        public string TestCollection(int infoPosition)
        {
            return null;
        }

        internal void ChangeCollection()
        {
        }

        private bool InterruptCollection(BroadcasterValueStructBuilder.RecycleLimitNotificationFrequency ident)
        {
            return true;
        }

        /// <summary>
        /// Returns true unconditionally, whatever state the item is in.
        /// </summary>
        protected override bool CanGetFileInfo()
        {
            return true;
        }

        /// <summary>
        /// The value is discarded.
        /// </summary>
        protected override void Propagate(string value)
        {
        }

        /// <summary>
        /// Returns null for any property name.
        /// </summary>
        protected override string PropertyToString(string asset)
        {
            return null;
        }

        /// <summary>
        /// Returns RC's default value for any parameter.
        /// </summary>
        protected override RC GetInfo(string param)
        {
            return default(RC);
        }

        /// <summary>
        /// Returns null, so no ListView is supplied to the base class.
        /// </summary>
        protected override System.Windows.Controls.ListView GetListView()
        {
            return null;
        }

        /// <summary>
        /// Static and takes no arguments; it changes no static state.
        /// </summary>
        public static void InitCollection()
        {
        }

        /// <summary>
        /// Writes nothing to ini. The section, writeRelativeFilePath and fileListFolder arguments
        /// are ignored.
        /// </summary>
        public void SaveToIni(IniFile ini, string section, bool writeRelativeFilePath, string fileListFolder)
        {
        }

        /// <summary>
        /// Returns null; FillCollection below returns null for any task and cfg.
        /// </summary>
        private string WriteCollection(int previous_ident)
        {
            return null;
        }

        private string FillCollection(string task, string[] cfg)
        {
            return null;
        }

        /// <summary>
        /// col is passed by ref but is not modified, and the result is null.
        /// </summary>
        private string AddCollection(string v, ref TemplateResolverQueue col)
        {
            return null;
        }

        /// <summary>
        /// LayoutKind.Auto lets the runtime reorder the fields, so the struct cannot be marshalled
        /// to unmanaged code. It groups a flag, a string and a back-reference to an
        /// ObjectProxyExpression for passing by ref to AddCollection.
        /// </summary>
        [StructLayout(LayoutKind.Auto)]
        private struct TemplateResolverQueue
        {
            public bool configurationSerializer;
            public string indexerSerializer;
            public ObjectProxyExpression _ReponseSerializer;
        }
    }
}
