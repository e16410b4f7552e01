using System.Collections.Generic;
using System.Drawing;
using System.Reflection;
using System.Drawing.Printing;

using Utils;
using CaldaZa.ITaskProc;
using TaskProcessor.Communicator;

namespace TaskLauncher
{
    /// <summary>
    /// What the task process gives CaldaZa beside its requests: the loading settings (its defaults,
    /// then the app's own settings on CaldaZa's keys) and the helper that extracts a file's content.
    /// Plain class (no WPF), so that a test can load it.
    /// </summary>
    public static class TaskProcSettings
    {
        static readonly MethodInfo resGetString = typeof(IniFile).Assembly.GetType("TaskProcessor.Communicator.__Res")
            .GetMethod("GetString", BindingFlags.NonPublic | BindingFlags.Static);

        /// <summary>
        /// A string of the app's __Res holder (internal to FCUtils), reached by reflection: Mono
        /// checks an assembly's friends by reading all its attributes, which fails on FCUtils' WPF
        /// ThemeInfo, so this code and its tests run there too.
        /// </summary>
        internal static string Res(string name)
        {
            return (string)resGetString.Invoke(null, new object[] { name });
        }

        /// <summary>
        /// The defaults the helpers read (margins in 1/100 inch, page sizes in inches): text pages
        /// A4 with 10-point Courier New, HTML and mail pages A4, CAD by the default layout, ZPL
        /// labels 4 x 6 in at 8 dots/mm. PCL.GhostPCLPath is where AppsInfo looks for GhostPCL, if
        /// the program is there.
        /// </summary>
        public static CLoadingSettings Defaults()
        {
            var ls = new CLoadingSettings();
            var a4 = new CPageSize { width = 8.27M, height = 11.69M };
            ls.SetValue("TEXT.PaperSize", new PaperSize("A4", 827, 1169));
            ls.SetValue("TEXT.PageMargins", new CPageMargins(40, 30, 40, 30));
            ls.SetValue("TEXT.FontSize", 10M);
            ls.SetValue("TEXT.Color", Color.Black);
            ls.SetValue("TEXT.LineSpacing", 0.15M);
            ls.SetValue("TEXT.LogFont", new CLogFont { sFaceName = "Courier New" });
            ls.SetValue("TEXT.CodePage", -1);
            ls.SetValue("PDF.DrawAnnotations", true);
            ls.SetValue("PDF.FromHtmlPageSize", a4);
            ls.SetValue("PDF.FromMailPageSize", a4);
            ls.SetValue("HTML.PageMargins", new CPageMargins(0, 0, 0, 0));
            ls.SetValue("CAD.PageMargins", new CPageMargins(0, 0, 0, 0));
            ls.SetValue("CAD.WorksheetName", "*default*");
            ls.SetValue("CAD.SplitWorksheets", false);
            ls.SetValue("CAD.SkipModelView", false);
            ls.SetValue("CAD.DefaultLineWeight", -1);
            ls.SetValue("CAD.PaperSizeLimit", new PaperSize("A4", 827, 1169));
            ls.SetValue("DOC.UpdateFields", false);
            ls.SetValue("DOC.SkipComments", false);
            ls.SetValue("DOC.HideRevisions", false);
            ls.SetValue("DOC.MarkupMode", EDOCMarkupMode.AsIs);
            ls.SetValue("PCL.LinesPerPage", 0);
            ls.SetValue("ZPL.ServiceUrl", "http://127.0.0.1:8089/v1/printers/");
            ls.SetValue("ZPL.dpmm", 8);
            ls.SetValue("ZPL.Width", 101.6M);
            ls.SetValue("ZPL.Height", 152.4M);
            ls.SetValue("ZPL.ProxyHost", "");
            ls.SetValue("ZPL.ProxyPort", 0);
            string ghostPCL = new AppsInfo().GetAppInfo(AppId.GhostPCL)?.exePath;
            if (Func.FileExists(ghostPCL))
                ls.SetValue("PCL.GhostPCLPath", ghostPCL);
            return ls;
        }

        /// <summary>
        /// The app's format options (TaskInvoker's loading settings, key names from the __Res
        /// holder) and SHX font folders ([GLOBAL_SETTINGS], the converter's [CAD]) go to CaldaZa's
        /// keys; what the app does not send keeps its value. The app's margins are in mm, its ZPL
        /// label size in inches, its page sizes in inches with "Default" (no size) for none.
        /// </summary>
        public static void MapAppSettings(IniFile ini, CLoadingSettings ls)
        {
            string s = Res("TaskInvoker_Settings_Section");
            if (ini.SectionExists(s)) {
                string worksheet = ini.GetString(s, Res("TaskInvoker_cad_worksheetName"), "");
                // The app's own default name is a hidden string: it keeps the default layout.
                if (!worksheet.IsNullOrEmpty() && worksheet != Res("TaskInvoker_cad_worksheetName_Default"))
                    ls.SetValue("CAD.WorksheetName", worksheet);
                SetBool(ini, s, "TaskInvoker_cad_splitWorksheets", ls, "CAD.SplitWorksheets");
                SetBool(ini, s, "TaskInvoker_cad_skipModelView", ls, "CAD.SkipModelView");
                SetBool(ini, s, "TaskInvoker_pdf_DrawAnnotations", ls, "PDF.DrawAnnotations");
                SetInt(ini, s, "TaskInvoker_cad_defaultLineWeight", ls, "CAD.DefaultLineWeight");
                SetInt(ini, s, "TaskInvoker_Filter_Unicode", ls, "TEXT.CodePage");
                SetInt(ini, s, "TaskInvoker_zpl_DPmm", ls, "ZPL.dpmm");
                SetInt(ini, s, "TaskInvoker_zpl_ProxyPort", ls, "ZPL.ProxyPort");
                if (ini.EntryExists(s, Res("TaskInvoker_zpl_ProxyHost")))
                    ls.SetValue("ZPL.ProxyHost", ini.GetString(s, Res("TaskInvoker_zpl_ProxyHost"), ""));
                if (ini.EntryExists(s, Res("TaskInvoker_Filter_LineSpacing")))
                    ls.SetValue("TEXT.LineSpacing", ini.GetFloat(s, Res("TaskInvoker_Filter_LineSpacing"), 0.15M));
                if (ini.EntryExists(s, Res("TaskInvoker_zpl_PaperWidth")))
                    ls.SetValue("ZPL.Width", ini.GetFloat(s, Res("TaskInvoker_zpl_PaperWidth"), 4M) * 25.4M);
                if (ini.EntryExists(s, Res("TaskInvoker_zpl_PaperHeight")))
                    ls.SetValue("ZPL.Height", ini.GetFloat(s, Res("TaskInvoker_zpl_PaperHeight"), 6M) * 25.4M);
                if (ini.GetBool(s, Res("TaskInvoker_DOC_PrintMarkups"), false))
                    ls.SetValue("DOC.MarkupMode", (EDOCMarkupMode)ini.GetInt(s, Res("TaskInvoker_DOC_PrintMarkupsMode"), (int)EDOCMarkupMode.AsIs));
                SetMargins(ini, s, "TaskInvoker_Filter_Margins", ls, "TEXT.PageMargins");
                SetMargins(ini, s, "TaskInvoker_Filter_HtmlMargins", ls, "HTML.PageMargins");
                SetMargins(ini, s, "TaskInvoker_cad_PageMargins", ls, "CAD.PageMargins");
                Paper.PD pd = Paper.PD.FromIni(ini, s, Res("TaskInvoker_pdf_FromHtmlPageSize"), "Default");
                if (pd.inchX > 0 && pd.inchY > 0)
                    ls.SetValue("PDF.FromHtmlPageSize", new CPageSize { width = pd.inchX, height = pd.inchY });
                pd = Paper.PD.FromIni(ini, s, Res("TaskInvoker_pdf_FromMailPageSize"), "Default");
                if (pd.inchX > 0 && pd.inchY > 0)
                    ls.SetValue("PDF.FromMailPageSize", new CPageSize { width = pd.inchX, height = pd.inchY });
                pd = Paper.PD.FromIni(ini, s, Res("TaskInvoker_Filter_PaperSize"), "Default");
                if (pd.inchX > 0 && pd.inchY > 0)
                    ls.SetValue("TEXT.PaperSize", new PaperSize(pd.name, (int)(pd.inchX * 100), (int)(pd.inchY * 100)));
                pd = Paper.PD.FromIni(ini, s, Res("TaskInvoker_cad_paperSizeLimit"), "Default");
                if (pd.inchX > 0 && pd.inchY > 0)
                    ls.SetValue("CAD.PaperSizeLimit", new PaperSize(pd.name, (int)(pd.inchX * 100), (int)(pd.inchY * 100)));
                if (ini.EntryExists(s, Res("TaskInvoker_Filter_Font") + "Font")) {
                    Tp_Font font = Tp_Font.FromIni(ini, s, Res("TaskInvoker_Filter_Font"));
                    ls.SetValue("TEXT.LogFont", new CLogFont { sFaceName = font.family, nWeight = font.weight, nFlags = font.italic ? 64 : 0 });
                    ls.SetValue("TEXT.FontSize", font.size);
                    ls.SetValue("TEXT.Color", Color.FromArgb((int)font.color));
                }
            }
            foreach (var names in new[] { new[] { Tags.GLOBAL_SETTINGS, Tags.cad_tryUseSHXFonts, Tags.cad_SHXFontFolders }, new[] { "CAD", "tryUseSHXFonts", "SHXFontFolders" } }) {
                List<string> folders = ini.GetStringList(names[0], names[2]);
                if (ini.GetBool(names[0], names[1], false) && !folders.IsNullOrEmpty())
                    ls.SetValue("CAD.FontsFolders", folders.FindAll(x => !x.IsNullOrEmpty()));
            }
        }

        static void SetBool(IniFile ini, string section, string key, CLoadingSettings ls, string lsKey)
        {
            if (ini.EntryExists(section, Res(key)))
                ls.SetValue(lsKey, ini.GetBool(section, Res(key), false));
        }

        static void SetInt(IniFile ini, string section, string key, CLoadingSettings ls, string lsKey)
        {
            if (ini.EntryExists(section, Res(key)))
                ls.SetValue(lsKey, ini.GetInt(section, Res(key), 0));
        }

        static void SetMargins(IniFile ini, string section, string key, CLoadingSettings ls, string lsKey)
        {
            if (!ini.EntryExists(section, Res(key) + "Margins"))
                return;
            Tp_Margins m = Tp_Margins.FromIni(ini, section, Res(key), 0, 0, 0, 0);
            ls.SetValue(lsKey, new CPageMargins(MmToHundredths(m.left), MmToHundredths(m.top), MmToHundredths(m.right), MmToHundredths(m.bottom)));
        }

        static float MmToHundredths(decimal mm)
        {
            return (float)(mm * 100M / 25.4M);
        }

        /// <summary>
        /// The helper that extracts the content of a file type, as GetDocInfo's tables list it:
        /// mails by Rebex, PDFs by ABCpdf, mail stores by PST, signed files by P7M.
        /// </summary>
        public static bool TryGetExtractHelper(FileType ft, out EHelperID helper)
        {
            switch (ft) {
                case FileType.Eml: case FileType.Msg: helper = EHelperID.Rebex; return true;
                case FileType.Pdf: helper = EHelperID.ABCPDF; return true;
                case FileType.Pst: case FileType.Ost: helper = EHelperID.PST; return true;
                case FileType.P7m: helper = EHelperID.P7M; return true;
                default: helper = (EHelperID)HelperId.Unknown; return false;
            }
        }
    }
}
