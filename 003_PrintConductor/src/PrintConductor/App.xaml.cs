/*
 * Runs the application's startup and holds its app-wide helpers. OnStart hooks the crash handler
 * and then walks the command line. The install, uninstall, activation and a few other switches do
 * their job and kill the process, while other arguments go lowercased into args. After that, an
 * install check may end the process, and the UI language is set from the current culture. Several
 * link builders share the tracking query from GetTrackString and the language-country pair.
 * PrinterInfo lists the target printer's papers and trays, fileInfo and GetFilePresets pass
 * through to the main window's print engine, and GetCoverPageList reads the templates folder.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Microsoft.Win32;
using Utils.Styles;
using System.Diagnostics;
using System.Drawing.Imaging;
using System.Security.Cryptography;
using System.Runtime.CompilerServices;
using System.Runtime;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Globalization;

namespace PrintConductor
{
	public partial class App : Application
	{
        internal const string Name = "Print Conductor";
        /// <summary>
        /// Created at the start of OnStart, before any switch handler uses it.
        /// </summary>
        internal InstallationHelper installHelper;
		/// <summary>
		/// Created in the constructor so that OnStart can add to it. It receives each command-line
		/// argument after the program path that doesn't end the process, lowercased, with a leading
		/// '/' turned into '-'.
		/// </summary>
		internal List<string> args;
        internal string language;
        internal string defaultPDFPrinterX64;
        /// <summary>
        /// Folder name, relative to the program's directory, that GetCoverPageList searches for
        /// templates.
        /// </summary>
        internal const string RELATIVE_TEMPLATES_FOLDERS_PATH = "PageTemplates";
        internal string crashMailTo = "crashreports@vendor.example";

        [MethodImpl(MethodImplOptions.NoInlining)]
        string GetTrackString(int Num = 7, int SubNum = 0, bool new_version = true) {
			string s = string.Format ("utm_source={0}&utm_medium={1}", Num, SubNum);
			if(new_version) {
				s += "&utm_campaign=downloader";
			}
			return s;
		}

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetOrderLink(string whence, string id)
		{
            // whence fills the currency parameter and id fills hop, with the tracking query and
            // the language-country pair in between.
            return string.Format("https://secure.avangate.com/order/cart.php?currency={0}&addcart={1}&affiliate={2}&hop={3}",
										whence,
                                        GetTrackString(),
                                        Utils.Win32.GetCurrentLangCountryPair(),
										id);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string GetOrderLink()
        {
            return "http://downloads.vendor.example/pcads/CPC5K911.zip";
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetContactSupportLink(string whence, string id)
		{
            // Builds the same cart URL as GetOrderLink, except that id goes into the ref parameter
            // instead of hop.
            return string.Format("https://secure.avangate.com/order/cart.php?currency={0}&addcart={1}&affiliate={2}&ref={3}",
                                        whence,
                                        GetTrackString(),
                                        Utils.Win32.GetCurrentLangCountryPair(),
										id);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetUninstallLink()
		{
            // The tracking query comes directly after '?', followed by the language-country pair
            // as aff.
            return string.Format("http://www.vendor.example/opr/uninstall.php?{0}&aff={1}", GetTrackString(), Utils.Win32.GetCurrentLangCountryPair());
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetFeaturedProductLink(string frm)
		{
            // frm is a composite format string: {0} receives the tracking query and {1} the
            // language-country pair. Any other braces in it must be doubled, or string.Format
            // throws FormatException.
            return string.Format(frm, GetTrackString(), Utils.Win32.GetCurrentLangCountryPair());
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetNewVersionLink(string newversion, string frm)
		{
            // frm must already hold a query part, because only '&' is appended. The version gets
            // the prefix "7.", so a newversion of "2.1" yields v=7.2.1.
            return string.Format(frm + "&{0}&aff={1}&v={2}", GetTrackString(), Utils.Win32.GetCurrentLangCountryPair(), "7." + newversion);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetVersionInfoTextLink(string suffix)
		{
            return "http://www.vendor.example/opr/version.txt" + suffix;
        }

        /// <summary>
        /// The version XML the update dialog (Classes/PropertyStrategy) reads: number, release notes, UpdateURL.
        /// </summary>
        public string GetVersionInfoXmlLink(string suffix)
        {
            return "https://www.vendor.example/printconductor-version-info.xml" + suffix;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string GetGeneralLink()
		{
            return "http://www.vendor.example/opr/dashboard.html";
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
        [System.Security.SecurityCritical]
        void ScoutClient_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            // Any exception raised while reporting is swallowed, so the handler doesn't raise a
            // second exception of its own.
            try
            {
                // The as-cast yields null when the main window is missing or of another type, and
                // then nothing is logged.
                MainWindow mw = Application.Current.MainWindow as MainWindow;

                if (mw != null)
                {
                    System.Exception ex = (System.Exception)e.ExceptionObject;
                    // The start tags opened here are closed in reverse order, so only the warning
                    // line is bold and larger.
                    mw.log.SetFontSizeStartTag(2);
                    mw.log.SetFontWeightStartTag("Bold");
                    mw.log.Warning("Unexpected Error! Please email your log below to our support.");
                    mw.log.SetFontWeightEndTag();
                    mw.log.SetFontSizeEndTag();

                    mw.log.Error(ex.ToString()+"\r\n<br/>");

                    // Cleanup runs only after the error text has been written, and the log is
                    // cleaned last.
                    mw.printProcessor.Cleanup();
                    mw.log.Cleanup();
                }
            }
            catch
            {
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void OnStart(object sender, StartupEventArgs e)
        {
            // Hooked first so that a failure in any later startup step is reported.
            AppDomain.CurrentDomain.UnhandledException += new UnhandledExceptionEventHandler(ScoutClient_UnhandledException);

            installHelper = new InstallationHelper();

            // Index 0 is the program path, so parsing starts at 1.
            for (int i = 1; i < Environment.GetCommandLineArgs().Length; i++)
            {
                string arg = Environment.GetCommandLineArgs()[i].ToLowerInvariant();
                // Single-character arguments skip switch parsing and go straight into args.
                if (arg.Length > 1)
                {
                    if (arg[0] == '-'
                    || arg[0] == '/')
                    {
                        // Normalizes '/x' to '-x', so "/Install" and "-install" both match. The
                        // rewritten value is also what reaches args when no case matches, so
                        // "/Foo" is stored as "-foo".
                        switch (arg = '-' + arg.Substring(1))
                        {
                            case "-uninstall":
                                {
                                    installHelper.OnUninstall();
                                    // Kill ends the process at once, so the rest of startup and
                                    // the application's normal exit handling don't run.
                                    Process.GetCurrentProcess().Kill();
                                    return;
                                }
                            case "-install":
                                {
                                    bool isTest = false;
                                    // Only arguments after -install are scanned, and the match is
                                    // a substring test, so any later argument that contains "-test
                                    // mode" turns on test mode.
                                    for (int j = i + 1; j < Environment.GetCommandLineArgs().Length; j++)
                                    {
                                        if (Environment.GetCommandLineArgs()[j].ToLowerInvariant().Contains("-test mode"))
                                        {
                                            isTest = true;
                                            break;
                                        }
                                    }

                                    installHelper.OnInstall(isTest);
                                    Process.GetCurrentProcess().Kill();
                                    return;
                                }
                            case "-update":
                            case "-no_hal":
                                {
                                    Process.GetCurrentProcess().Kill();
                                    return;
                                }
                            case "-act":
                                {
                                    ProductManager pm = new ProductManager("PrintConductor", 7, 0, true);
                                    // The activation key is the next argument; if -act is the last
                                    // argument, no key is saved but the process still ends.
                                    if (i < Environment.GetCommandLineArgs().Length - 1)
                                        pm.SaveActivationKey(Environment.GetCommandLineArgs()[i + 1]);

                                    Process.GetCurrentProcess().Kill();
                                    return;
                                }
                        }
                    }
                }
                args.Add(arg);
            }

            // Any non-zero result from the integrity check ends the process before the UI language
            // is set.
            if (installHelper.CheckInstallIntegrity() != 0)
            {
                Process.GetCurrentProcess().Kill();
                return;
            }

            // Sets the default Language of every framework element to the current culture's IETF
            // tag, so WPF bindings format numbers and dates by the user's culture rather than
            // WPF's built-in en-US default.
            FrameworkElement.LanguageProperty.OverrideMetadata(typeof(FrameworkElement), new FrameworkPropertyMetadata(XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.IetfLanguageTag)));
        }

                
        [MethodImpl(MethodImplOptions.NoInlining)]
        public void SetWindowStyle(Window window, WindowChrome_Style.WindowKind windowKind)
		{
            // The style is a shared instance, so values set here persist into the next call. Other
            // window kinds keep the icon size left by the last MainWindow call.
            WindowChrome_Style style = WindowChrome_Style.Instance;
            // These two brushes go directly on the window; the other values go on the shared style
            // and take effect through Setup.
            window.BorderBrush = new System.Windows.Media.SolidColorBrush(Utils.Func.ToColor(0xFF00417B));
            window.Background = new System.Windows.Media.SolidColorBrush(Utils.Func.ToColor(0xFFE8F3FF));
            style.BorderBrushActive = new System.Windows.Media.SolidColorBrush(Utils.Func.ToColor(0xFF017ACB));
            style.BorderBrushInactive = new System.Windows.Media.SolidColorBrush(Utils.Func.ToColor(0xFF003D65));
            style.CaptionBrush = new System.Windows.Media.SolidColorBrush(Utils.Func.ToColor(0xFF00417B));
            if (windowKind == WindowChrome_Style.WindowKind.MainWindow)
            {
                style.CaptionHeight = 34;
                style.BorderThickness = new Thickness(5, 5, 5, 5);
                style.IconWidth = style.IconHeight = 20;
            }
            else
            {
                style.CaptionHeight = 26;
                style.BorderThickness = new Thickness(3, 3, 3, 3);
            }
            style.IconSource = Application.Current.Resources["app_ico"] as System.Windows.Media.ImageSource;
            style.IconMargin = new Thickness(1, 0, 0, 4);
            // Setup is called only after every style value above has been assigned, so all of them
            // are in place when it runs.
            style.Setup(window, windowKind);
            System.Windows.Media.TextOptions.SetTextRenderingMode(window, System.Windows.Media.TextRenderingMode.ClearType);
            System.Windows.Media.TextOptions.SetTextFormattingMode(window, System.Windows.Media.TextFormattingMode.Display);
        }

        /// <summary>
        /// Paper sizes and trays of the printer the engine prints to, for the settings dialog.
        /// </summary>
        internal class PrinterInfo
        {
            /// <summary>
            /// Refresh replaces these whole and never fills them in place.
            /// </summary>
            Dictionary<int, string> papers = new Dictionary<int, string>();
            Dictionary<int, string> trays = new Dictionary<int, string>();

            /// <summary>
            /// printerName is the printer the engine prints to; passed in, as the settings dialog
            /// refreshes off the UI thread, where the main window can't be read.
            /// </summary>
            public void Refresh(string printerName)
            {
                // Built in local variables and assigned to the fields at the end, so the fields
                // never point at a dictionary that is still being filled.
                var p = new Dictionary<int, string>();
                // Trays start with three fixed choices; a printer tray whose raw kind equals one
                // of their keys overwrites that entry.
                var t = new Dictionary<int, string>
                {
                    { (int)Utils.SourceTrayId.AsInPrinter, Utils.Localization.T._("As in printer settings") },
                    { (int)Utils.SourceTrayId.PageSizeBased, Utils.Localization.T._("By page size") },
                    { (int)Utils.SourceTrayId.AsInDocument, Utils.Localization.T._("As in document") },
                };
                var ps = new System.Drawing.Printing.PrinterSettings();
                // A null or empty name keeps the printer that a new PrinterSettings selects by
                // default.
                if (!string.IsNullOrEmpty(printerName))
                    ps.PrinterName = printerName;
                // An invalid printer leaves an empty paper list and only the three fixed trays.
                if (ps.IsValid)
                {
                    foreach (System.Drawing.Printing.PaperSize paper in ps.PaperSizes)
                        p[paper.RawKind] = paper.PaperName;
                    foreach (System.Drawing.Printing.PaperSource source in ps.PaperSources)
                        t[source.RawKind] = source.SourceName;
                }
                papers = p;
                trays = t;
            }

            /// <summary>
            /// Returns the stored dictionary itself, so callers share it. A later Refresh swaps in
            /// a new one rather than changing the one already handed out.
            /// </summary>
            public Dictionary<int, string> GetPaperListWithNames() { return papers; }

            public Dictionary<int, string> GetTrayListWithNames() { return trays; }
        }

        internal PrinterInfo printerInfo = new PrinterInfo();

        /// <summary>File types and descriptions: the print engine's.</summary>
        internal Utils.FilesInfo fileInfo { get { return (Current.MainWindow as PrintConductor.MainWindow).printProcessor.fileInfo; } }

        /// <summary>The helpers offered per file type, first the default: the print engine's.</summary>
        internal Dictionary<Utils.FileType, List<Utils.HelperId>> GetFilePresets()
        {
            // Current.MainWindow must be a PrintConductor.MainWindow; otherwise the as-cast gives
            // null and this line throws NullReferenceException.
            return (Current.MainWindow as PrintConductor.MainWindow).printProcessor.FileHelpers;
        }

        /// <summary>
        /// Names of the cover page templates (HTML files in the templates folder beside the program).
        /// </summary>
        internal IEnumerable<string> GetCoverPageList()
        {
            // The folder is resolved beside the executing assembly, not in the working directory.
            var folder = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), RELATIVE_TEMPLATES_FOLDERS_PATH);
            if (!System.IO.Directory.Exists(folder))
                return Enumerable.Empty<string>();
            // Only top-level .html files count. Their names lose the extension, so "Fax.html" is
            // listed as "Fax", and they are sorted with the default string comparer.
            return System.IO.Directory.GetFiles(folder, "*.html").Select(System.IO.Path.GetFileNameWithoutExtension).OrderBy(x => x);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public App() {
            // args must exist before OnStart runs, because its parsing loop adds to it.
            args = new List<string>();
        }
    }
}
