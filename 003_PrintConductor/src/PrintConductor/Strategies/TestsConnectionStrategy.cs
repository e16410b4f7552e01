/*
 * Keeps per-file state for a StatusDatabase subclass. It is built either from a FileType and a
 * role number, or from a FileType plus an archive entry whose status, problem and lengths are
 * copied in. Most display, colour and value members return null, default or a constant. Date reads
 * the stored FileType, while the watermark, collage and printer-profile properties pass through to
 * PrintPropertiesSettings. SaveToIni writes path, folder, status, watermark and collage values
 * into one INI section, and a static constructor runs ConnectImporter, PopConnection and
 * PatchMessage once and creates a shared icon dictionary.
 */
using PrintConductor.Configurations;
using PrintConductor.Extensions;
using PrintConductor.Specifications;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Media;

namespace PrintConductor.Strategies
{
     /// <summary>
     /// Overrides CanGetFileInfo, Propagate, GetListView, GetInfo and PropertyToString from
     /// StatusDatabase; the first returns true and the others do nothing or return null or default.
     /// </summary>
     public class TestsConnectionStrategy : Utils.Consumers.StatusDatabase
    {
        internal void PrepareDic() { }
        /// <summary>
        /// Values run from 0 to 4 in declared order, so default(Status) is Waiting, the same value
        /// _ExpressionThread starts with.
        /// </summary>
        public enum Status
        {
            Waiting,
            Running,
            Paused,
            Error,
            Completed
        }

        /// <summary>
        /// Pause is the only member and equals 1, so default(CommonLookupOptions), which
        /// InterruptDic returns, is 0 and matches no named member.
        /// </summary>
        public enum CommonLookupOptions
        {
            Pause = 1
        }

        /// <summary>
        /// Runs once, before the first instance is created or any static member is used.
        /// ConnectImporter, PopConnection and PatchMessage are called in that order, then
        /// _ProducerThread is set to 1 and an empty icon dictionary is made for all instances to
        /// share.
        /// </summary>
        static TestsConnectionStrategy()
        {
            Utils.Consumers.TestThreadConsumer.ConnectImporter();
            Utils.Consumers.TestThreadConsumer.PopConnection();
            MessageTokenizer.PatchMessage();
            _ProducerThread = 1;
            _ExporterThread = new Dictionary<string, ImageSource>(); 
        }

        TestsConnectionStrategy.CommonLookupOptions interpreterThread;
        string _TestsThread;
        string m_FieldThread;
        int taskThread;
        string _StubThread;
        string m_SingletonThread;
        int identifierThread;
        string writerThread;
        string m_ErrorThread;
        string _BaseThread;
        static int _ProducerThread;
        bool m_WrapperThread;

        public TestsConnectionStrategy.CommonLookupOptions InterruptDic()
        {
            return default;
        }

        public void IncludeDic(TestsConnectionStrategy.CommonLookupOptions first)
        {
        }

        public string? Pages_Display { get => null; }
        public System.Windows.Media.SolidColorBrush? Pages_Color { get => null; }
        public bool WriteDic()
        {
            return true;
        }

        public string? Attachments_Display { get => null; }
        public System.Windows.Media.SolidColorBrush? Attachments_Color { get => null; }

        public bool ResetDic()
        {
            return true;
        }




        public string? MailDeliveryTime_Display { get => null; }
        public System.Windows.Media.SolidColorBrush? MailDeliveryTime_Color { get => null; }

        internal bool _ServerThread = false;

        public bool SetupDic()
        {
            return true;
        }


        /// <summary>
        /// The archive-entry constructor sets _ReponseThread to the entry length (0 for
        /// directories) and issuerThread to the entry's Length2; the other two stay at 0 in every
        /// constructor here.
        /// </summary>
        public long _ReponseThread, issuerThread, comparatorThread, refThread ;
        /// <summary>
        /// Holds the FileType passed to either public constructor; Date reads DateModified from it,
        /// so it must be set before Date is read.
        /// </summary>
        public Utils.FileType _CallbackThread = null;
        public Utils.RC paramsThread;

        public int _DescriptorThread, _RoleThread;
        public int m_InterceptorThread = 0;

        public Status _ExpressionThread = Status.Waiting;



        readonly Utils.Templates.ParamTagTemplate customerThread;
        /// <summary>
        /// Keeps the passed FileType and role number and marks that same FileType object Permanent,
        /// so the caller sees the change. The custom font fields get null! only to quiet nullable
        /// warnings; they still hold null.
        /// </summary>
        public TestsConnectionStrategy(Utils.FileType fileType, Utils.LongFileInfo cust, int version_role)
        {
            _CallbackThread = fileType;
            _CallbackThread.Permanent = true;

            m_CustomExtraProtectionPropertyThread = false;
            m_CustomFontImagePathThread = null!;
            m_CustomFontSizeThread = null!;

            _RoleThread = version_role;
        }

        /// <summary>
        /// Builds the object from an archive entry: status, problem and the entry's ToString text
        /// are copied first, then length and time are chosen by whether the FileType is a
        /// directory, and Length2 is stored in both cases.
        /// </summary>
        public TestsConnectionStrategy(Utils.FileType info, Utils.Archive.Entry pred)
        {

            _CallbackThread = info;
            _CallbackThread.Permanent = true;
            m_PackContentStatusThread = pred.Status;
            m_PackContentProblemThread = pred.Problem;
            m_CustomExtraArchiveDataThread = pred.ToString();
            m_CustomExtraProtectionPropertyThread = false;
            m_CustomFontImagePathThread = null!;
            m_CustomFontSizeThread = null!;

            DateTime dt;

            // For a directory the stored length is 0 and the time is the entry's LastModified in
            // local time; for a file the length is pred.Length and the time comes from
            // TimeSettings.LastWriteTime.
            if (info.IsDirectory)
            {
                _ReponseThread = 0;
                dt = pred.LastModified.Local;
                // The count passed in is the length of filesThread only when the entry data is
                // packed, otherwise 0; a packed entry holding three files gives 3. Data is
                // asserted non-null with !, so a null Data throws NullReferenceException here.
                m_CustomExtraFileDataThread = PrintConductor.Properties.Localization.Localize.PreviewPaneDirectorySelected(pred.Data!.Packed? pred.Data.filesThread.Length: 0);
            }
            else
            {
                _ReponseThread = pred.Length;
                dt = pred.TimeSettings.LastWriteTime.Value.Local;
            }
            issuerThread = pred.Length2;
            Date = dt;
        }

        /// <summary>
        /// Leaves every field at its default, including _CallbackThread, so reading Date on an
        /// instance made this way throws NullReferenceException.
        /// </summary>
        protected TestsConnectionStrategy()
        {
        }

        public static TestsConnectionStrategy StopDic()
        {
            return null;
        }

        public static TestsConnectionStrategy StartDic(string last)
        {
            return null;
        }

        public void CalculateDic(string instance)
        {
        }

        public Utils.Classes.WatcherModelClass _RegThread;

        public System.Windows.Media.SolidColorBrush? RowBackgroundColor
        {
            get
            {
                return null;
            }
        }

        #region Name
        public string Name { get => null; set { } }
        public System.Windows.Media.SolidColorBrush? NameColor { get => null; }
        #endregion Name



        #region Type
        public string Type { get => null; set { } }
        #endregion Type

        #region Size
        public string Size
        {
            get => null;
            set { }
        }
        #endregion Size


        #region Date
        /// <summary>
        /// Reads DateModified from the stored FileType on each access; the setter stores nothing.
        /// </summary>
        public DateTime Date { get => _CallbackThread.DateModified; set { } }
        public string? Date_Display { get => null; }
        #endregion Date


        public string? Path
        {
            get => null;
            set { }
        }

        public int ComputeValue()
        {
            return 0;
        }

        public void RestartValue(int column_res)
        {
        }

        public string SearchValue()
        {
            return null;
        }

        public void CreateValue(string config)
        {
        }

        public string PostDic(int indexOf_param) { return null; }

        public void ResolveDic(int itemX, string map) { }

        #region Archive
        public String? Archive
        {
            get => null;

            set { }
        }

        public string UpdateDic(int spec_amount) { return null; }


        public int SelectValue()
        {
            return 0;
        }

        public string? ReadValue =>
            null;



        public string? GetFolderPathСonsideringArchive
        {
            get => null;
        }
        #endregion Archive





        #region Status
        public System.Windows.DataTemplate? StatusImagePath
        {
            get => null;
        }

        public string? ErrorText =>
            null;


        public string? ErrorRowHeight =>
            null;


        public System.Windows.Visibility ErrorDetailsBtnVisibility =>
            default;


        private string PrintDic(string info, string[] cust) { return null; }
        #endregion Status


        #region Icon
        /// <summary>
        /// Static, so one icon dictionary is shared by all instances; the static constructor
        /// creates it empty.
        /// </summary>
        static Dictionary<string, ImageSource> _ExporterThread;
        public System.Windows.Media.ImageSource FileIconImagePath
        {
            get
            {
                return null;
            }
        }
        #endregion Icon


        /// <summary>
        /// The attribute tells nullable analysis that separateSettings is non-null whenever this
        /// property returns true, and it returns true for every instance.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.MemberNotNullWhen(true, "separateSettings")]
        public bool HasSeparateSettings =>
            true;




        public int ChangeValue()
        {
            return 0;
        }

        public void DisableValue(int num_item)
        {
        }


        public string? ItemCopies_Display =>
            null;

        public System.Windows.FontWeight ItemCopies_DisplayBold =>
            default;

        public string VisitValue
        {
            get => null;
            set
            {
            }
        }





        public string? ItemPageRange_Display =>
            null;

        public System.Windows.FontWeight ItemPageRange_DisplayBold =>
            default;



        public Utils.SourceTrayId CustomizeValue()
        {
            return default;
        }

        public void NewValue(Utils.SourceTrayId setup)
        {
        }



        public string? ItemPaperSource_Display =>
            null;

        public System.Windows.FontWeight ItemPaperSource_DisplayBold =>
            default;

        private string CloneDic(string param, ref AccountProxy cust)
        {
            return null;
        }

        public Dictionary<string, int>? TrayIdForPages
        {
            get => null;
            set
            {
            }
        }




        public Utils.PaperSizeId CalculateValue()
        {
            return default;
        }

        public void PatchValue(Utils.PaperSizeId i)
        {
        }



        public string? ItemPaperSize_Display =>
            null;

        public System.Windows.FontWeight ItemPaperSize_DisplayBold =>
            default;



        public Utils.ScaleMode PrepareValue()
        {
            return default;
        }

        public void DefineValue(Utils.ScaleMode key)
        {
        }

        public string? ItemScaleMode_Display =>
            null;

        public System.Windows.FontWeight ItemScaleMode_DisplayBold =>
            default;

        public int CloneValue()
        {
            return 0;
        }

        public void InterruptValue(int spec)
        {
        }



        public Utils.CollationMode InitValue()
        {
            return default;
        }

        public void WriteValue(Utils.CollationMode spec)
        {
        }

        public string? ItemCollation_Display =>
            null;

        public System.Windows.FontWeight ItemCollation_DisplayBold =>
            default;



        public Utils.DuplexMode SetupValue()
        {
            return default;
        }

        public void CalcValue(Utils.DuplexMode value)
        {
        }

        public string? ItemDuplexMode_Display =>
            null;

        public System.Windows.FontWeight ItemDuplexMode_DisplayBold =>
            default;



        public Utils.PageOrientation PublishValue()
        {
            return default;
        }

        public void ForgotValue(Utils.PageOrientation ident)
        {
        }

        public string? ItemOrientation_Display =>
            null;

        public System.Windows.FontWeight ItemOrientation_DisplayBold =>
            default;



        public Utils.PrinterColorMode RegisterValue()
        {
            return default;
        }

        public void RevertValue(Utils.PrinterColorMode spec)
        {
        }

        public string? ItemColorMode_Display =>
            null;

        public System.Windows.FontWeight ItemColorMode_DisplayBold =>
            default;



        public Utils.Classes.WatcherModelClass.TaskConnectionStrategy AdditionalWatermarkMode
        {
            get => default;
            set { }
        }

        /// <summary>
        /// Reads and writes go straight to a field on a sub-object of PrintPropertiesSettings. The
        /// ! operators only silence nullable warnings, so a null PrintPropertiesSettings throws
        /// NullReferenceException and a null value is stored as is.
        /// </summary>
        public TaskProcessor.Communicator.Tp_WatermarkList? AdditionalWatermarks
        {
            get => PrintPropertiesSettings!.SonatypeCtrlContainer.requestThread;
            set => PrintPropertiesSettings!.SonatypeCtrlContainer.requestThread = value!;
        }

        /// <summary>
        /// Same pass-through as AdditionalWatermarks, backed by a field on
        /// PrintPropertiesSettings.DecoratorManager; SaveToIni reads it to write the PagesCollage
        /// key.
        /// </summary>
        public TaskProcessor.Communicator.Tp_PagesCollage? PagesCollage
        {
            get => PrintPropertiesSettings!.DecoratorManager.asyncsonatypevulnThread;
            set => PrintPropertiesSettings!.DecoratorManager.asyncsonatypevulnThread = value!;
        }

        #region ItemCollage
        public string? PagesCollage_Display =>
            null;

        public System.Windows.FontWeight ItemPagesCollage_DisplayBold =>
            default;
        #endregion ItemCollage

        #region ItemPrinterProfile
        /// <summary>
        /// Backed by ScriptManager.utilsThread on PrintPropertiesSettings, with the same null
        /// behaviour as the two properties above.
        /// </summary>
        public TaskProcessor.Communicator.Tp_PrinterProfile? PrinterProfile
        {
            get => PrintPropertiesSettings!.ScriptManager.utilsThread;
            set => PrintPropertiesSettings!.ScriptManager.utilsThread = value!;
        }

        public string? PrinterProfile_Display =>
            null;
        #endregion ItemPrinterProfile

        #region ItemCustomText
        public string? ItemCustomText
        {
            get => null;
            set { }
        }
        #endregion ItemCustomText


        public void PatchDic()
        {
        }
        private bool DefineDic(FieldConnectionStrategy.IndentStyle init)
        {
            return true;
        }
        protected override bool CanGetFileInfo() =>
            true;

        protected override void Propagate(string config)
        {
        }

        protected override System.Windows.Controls.ListView GetListView()
        {
            return null;
        }

        protected override Utils.RC GetInfo(string last)
        {
            return default;
        }

        protected override string PropertyToString(string task)
        {
            return null;
        }

        private string AddDic(int info_counter)
        {
            return null;
        }

        /// <summary>
        /// Serializable nested type with one shared instance in _EventProxy. Its static constructor
        /// calls ConnectImporter, PopConnection and PatchMessage and then creates that instance,
        /// whose own constructor calls the same three again, so the first use of the type runs the
        /// sequence twice.
        /// </summary>
        [Serializable]
        private sealed class ProccesorInitializerConfig
        {
            public readonly static ProccesorInitializerConfig _EventProxy;
            public static Action? m_StatusProxy;

            static ProccesorInitializerConfig()
            {
                Utils.Consumers.TestThreadConsumer.ConnectImporter();
                Utils.Consumers.TestThreadConsumer.PopConnection();
                MessageTokenizer.PatchMessage();
                _EventProxy = new ProccesorInitializerConfig();
            }

			public ProccesorInitializerConfig()
			{
                Utils.Consumers.TestThreadConsumer.ConnectImporter();
                Utils.Consumers.TestThreadConsumer.PopConnection();
                MessageTokenizer.PatchMessage();
            }

            internal void PushConnection()
            {
            }
        }

        /// <summary>
        /// Auto layout lets the runtime order the fields as it chooses, so this struct cannot be
        /// passed to unmanaged code through P/Invoke. CloneDic takes it by ref, so it is not
        /// copied.
        /// </summary>
        [StructLayout(LayoutKind.Auto)]
        private struct AccountProxy
        {
            public bool queueProxy;
            public string getterProxy;
            public TestsConnectionStrategy m_InterpreterProxy;
        }

        public static void CompareDic()
        {
        }
        /// <summary>
        /// Writes five keys into one INI section in this order. Path comes from CallbackDic() and
        /// FolderPath from Path, both passed through StpUtils.checkJobFilepath with the
        /// relative-path flag and list folder; Status comes next, from
        /// _ExpressionThread.ComputeDic().
        /// </summary>
        public void SaveToIni(Utils.IniFile ini, string section, bool writeRelativeFilePath, string fileListFolder)
        {
            ini.details(section, "Path", StpUtils.checkJobFilepath(CallbackDic(), writeRelativeFilePath, fileListFolder));
            ini.details(section, "FolderPath", StpUtils.checkJobFilepath(Path!, writeRelativeFilePath, fileListFolder));
            ini.details(section, "Status", _ExpressionThread.ComputeDic());
            // A null watermark list or collage gives an empty string rather than skipping the key,
            // so details is still called for both keys; with no collage set, for example,
            // PagesCollage is written as empty.
            ini.details(section, "AdditionalWatermarks", AdditionalWatermarks == null ? "" : AdditionalWatermarks.ComputeDic());
            ini.details(section, "PagesCollage", PagesCollage == null ? "" : PagesCollage.ComputeDic());
        }
    }
}
