/*
 * Serves as the WPF application object. It owns the logger, the settings object, the
 * single-instance guard and the collected command-line arguments, builds the site links the UI
 * opens, and styles windows. Application_Startup runs the launch in a fixed order: hook crash
 * logging, open the start log or exit, parse switches and exit early for install-type ones, check
 * the installation, load settings, exit if another copy runs, then set the default UI language.
 * The link builders share LambValue for the version tag, and most pass through HandleValue, which
 * drops utm parameters when m_RuleStrategy is false.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Collections.Generic;
// Custom
using Local = Utils.LongPath;
using RC = Utils.RC;
using ExitCode = Utils.ExitCode;
using UserResourceShareMode = Utils.UserResourceShareMode;
using Win32 = Utils.Win32;
using SingleAppInstance = Utils.Win32.SingleAppInstance;
using SingleAppInstance_HWND = Utils.Win32.SingleAppInstance_HWND;
using Controls = Utils.Controls;
using Styles = Utils.Styles;
using Func = Utils.Func;
using T = Utils.Localization.T;
using System.Runtime.ExceptionServices;
using System.Security;

namespace PrintConductor.Schemes
{
    public partial class IssuerStatusSchema : System.Windows.Application
    {
        #region Values
        internal const string Name = "Print Conductor";

        #region Strings

        internal String m_ExporterStrategy = "en";
        /// <summary>
        /// Captured once when the application object is created, so later culture changes do not
        /// update it.
        /// </summary>
        internal String m_ConfigStrategy = System.Globalization.CultureInfo.CurrentCulture.Name;

        #endregion Strings

        /// <summary>
        /// Logger used throughout startup and by the crash handler; it is constructed with the
        /// application name.
        /// </summary>
        internal PrintConductor.Classes.TokenStrategy _QueueStrategy = new PrintConductor.Classes.TokenStrategy("Print Conductor");
        internal PrintConductor.Serialization.PublisherStrategySerializer _HelperStrategy;

        internal Definitions.WriterStrategy _InvocationStrategy = new Definitions.WriterStrategy();

        internal Utils.Win32.SingleAppInstance parserStrategy;

        /// <summary>
        /// Receives every command-line argument after the executable path, lowercased, with a
        /// leading '/' on switches rewritten to '-'.
        /// </summary>
        internal List<string> getterStrategy = new List<string>();

        #region CustomPages

        internal ProducerStatusSchema taskStrategy;

        #endregion CustomPages

        #endregion Values

        #region Stuff/UrlFactory
        /// <summary>
        /// Builds the version tag for links; the defaults give "s_pc11.0_c", and pre set to false
        /// drops the "_c" suffix.
        /// </summary>
        private string LambValue(int nextTag = 11, int sig = 0, bool pre = true)
        {
            string _ret = String.Format("s_pc{0}.{1}", nextTag, sig);
            if (pre)
                _ret += "_c"; //PortableMode
            return _ret;
        }

        /// <summary>
        /// When m_RuleStrategy is false, cuts the string at the first "?utm_" and removes the whole
        /// query; for example, "page?utm_source=x" becomes "page". A query that does not start with
        /// utm_ is left unchanged.
        /// </summary>
        private string HandleValue(string loadString)
        {
            if (!this._InvocationStrategy.m_RuleStrategy)
            {
                var pos = loadString.IndexOf("?utm_");
                if (pos != -1)
                    loadString = loadString.Substring(0, pos);
            }

            return loadString;
        }

        /// <summary>
        /// param fills the campaign and selection the ID; the version tag and the language-country
        /// pair come from LambValue and Win32.
        /// </summary>
        public string SetupValue(string param, string selection)
        {
            return HandleValue(
                String.Format(
                    "https://www.vendor.example/order?utm_source=printconductor&utm_medium=app&utm_campaign={0}&utm_content=%7Bversion%3D{1}%7D%7Blang%3D{2}%7D%7BID%3D{3}%7D",
                    param, this.LambValue(), Win32.GetCurrentLangCountryPair(), selection
                )
            );
        }
        
        public static string InstantiateValue()
        {
            return "https://www.vendor.example/order";
        }

        public string ValidateValue(string param, string selection)
        {
            return HandleValue(
                String.Format(
                    "https://www.vendor.example/support?utm_source=printconductor&utm_medium=app&utm_campaign={0}&utm_content=%7Bversion%3D{1}%7D%7Blang%3D{2}%7D%7BID%3D{3}%7D",
                    param, this.LambValue(), Win32.GetCurrentLangCountryPair(), selection
                )
            );
        }

        public string QueryValue()
        {
            return HandleValue(
                String.Format(
                    "https://www.vendor.example/uninstall?utm_source=printconductor&utm_medium=app&utm_campaign=uninstall&utm_content=%7Bversion%3D{0}%7D%7Blang%3D{1}%7D",
                    this.LambValue(), Win32.GetCurrentLangCountryPair()
                )
            );
        }

        public string ReflectValue(string param)
        {
            return HandleValue(
                String.Format(
                    "https://www.vendor.example/how-to?utm_source=printconductor&utm_medium=app&utm_campaign={0}&utm_content=%7Bversion%3D{1}%7D%7Blang%3D{2}%7D",
                    param, this.LambValue(), Win32.GetCurrentLangCountryPair()
                )
            );
        }

        public string RestartValue()
        {
            return HandleValue(
                String.Format(
                    "https://www.vendor.example/how-to/settings/common-settings?utm_source=printconductor&utm_medium=app&utm_campaign=help&utm_content=%7Bversion%3Dhelp%7D%7Blang%3D{0}%7D",
                    this.LambValue(), Win32.GetCurrentLangCountryPair()
                )
            );
        }

        public string ExcludeValue()
        {
            return HandleValue(
                String.Format(
                    "https://www.vendor.example/how-to/settings/print-engine?utm_source=printconductor&utm_medium=app&utm_campaign=help&utm_content=%7Bversion%3Dhelp%7D%7Blang%3D{0}%7D",
                    this.LambValue(), Win32.GetCurrentLangCountryPair()
                )
            );
        }

        public string InsertValue()
        {
            return HandleValue(
                String.Format(
                    "https://www.vendor.example/how-to/settings/file-extension-aliases?utm_source=printconductor&utm_medium=app&utm_campaign=help&utm_content=%7Bversion%3Dhelp%7D%7Blang%3D{0}%7D",
                    this.LambValue(), Win32.GetCurrentLangCountryPair()
                )
            );
        }

        public string EnableValue()
        {
            return HandleValue(
                String.Format(
                    "https://www.vendor.example/how-to/settings/watermarks?utm_source=printconductor&utm_medium=app&utm_campaign=help&utm_content=%7Bversion%3Dhelp%7D%7Blang%3D{0}%7D",
                    this.LambValue(), Win32.GetCurrentLangCountryPair()
                )
            );
        }

        public string ConnectValue()
        {
            return HandleValue(
                String.Format(
                    "https://www.vendor.example/how-to/settings/pre-print-operations?utm_source=printconductor&utm_medium=app&utm_campaign=help&utm_content=%7Bversion%3Dhelp%7D%7Blang%3D{0}%7D",
                    this.LambValue(), Win32.GetCurrentLangCountryPair()
                )
            );
        }

        /// <summary>
        /// param is itself the format string: {0} receives the version tag and {1} the language
        /// pair. A {2} or any unescaped brace in it makes String.Format throw FormatException.
        /// </summary>
        public string CustomizeValue(string param)
        {
            return HandleValue(
                String.Format(
                    param,
                    this.LambValue(), Win32.GetCurrentLangCountryPair()
                )
            );
        }

        /// <summary>
        /// baseUrl must not already contain a query, because one is appended with '?'. The version
        /// is sent with a prefix, so version "X" becomes requested_version=newversion_X.
        /// </summary>
        public string DeleteValue(string version, string baseUrl)
        {
            return HandleValue(
                String.Format(
                    baseUrl + "?utm_source=printconductor&utm_medium=app&utm_campaign=getnewversion&utm_content=%7Bversion%3D{0}%7D%7Blang%3D{1}%7D%7Brequested_version%3D{2}%7D",
                    this.LambValue(), Win32.GetCurrentLangCountryPair(), "newversion_" + version
                )
            );
        }

        /// <summary>
        /// Not passed through HandleValue, so its query parameters are kept whatever m_RuleStrategy
        /// holds.
        /// </summary>
        public string WriteValue()
        {
            return String.Format(
                "https://www.vendor.example/news?utm_source=printconductor&utm_medium=app&utm_content=%7Bversion%3D{0}%7D%7Blang%3D{1}%7D",
                this.LambValue(), Win32.GetCurrentLangCountryPair()
            );
        }

        /// <summary>
        /// Appends param as given, so the caller supplies the leading '?', as startup does with
        /// "?uninstall" and "?welcome".
        /// </summary>
        public string OrderValue(string param)
        {
            return
                "https://www.vendor.example/printconductor-version-info.txt" + param;
        }

        public string ForgotValue(string parameters)
        {
            return "https://www.vendor.example/printconductor-version-info.xml" + parameters;
        }

        public string VerifyValue()
        {
            return "https://www.vendor.example";
        }
        #endregion Stuff/UrlFactory

        #region PdfIssues

        /// <summary>
        /// &amp;&amp; binds tighter than ||, so this is true for a single print job, or for an
        /// enabled collage that does not start the next document on a new sheet.
        /// </summary>
        internal bool CalculateValue()
        {
            return this._InvocationStrategy.m_DefinitionStrategy.ps.singlePrintJob ||
                this._InvocationStrategy.m_DefinitionStrategy.ps.pagesCollage.enabled && !this._InvocationStrategy.m_DefinitionStrategy.ps.pagesCollage.startNextDocOnNewSheet;
        }

        #endregion PdfIssues

		/// <summary>
		/// Handler for AppDomain unhandled exceptions: it writes a fatal record with the exception
		/// text, then restores the logger's output. ExceptionObject is not always an Exception, so
		/// the text is written only when the cast succeeds. Everything runs inside a catch-all, so
		/// a failure while logging cannot throw from the crash handler.
		/// </summary>
		[HandleProcessCorruptedStateExceptions]
        [SecurityCritical]
        private void ComputeValue(object sender, UnhandledExceptionEventArgs e)
        {
            try
            {
                if (this._QueueStrategy != null)
                {
                    this._QueueStrategy.RestoreOutput(null, "e");
                    var _saveRec = this._QueueStrategy.RedirectOutputTo(this._QueueStrategy.NewRec_Fatal("An unhandled exception occurred. Print Conductor crashed"));

                    var ex = e.ExceptionObject as Exception;
                    if (ex != null)
                        this._QueueStrategy.Error(ex.ToString());

                    this._QueueStrategy.RestoreOutput(_saveRec, null);
                    this._QueueStrategy.IncludeInstance();
                }
            }
            catch
            {
            }
        }
        private void Application_Startup(object sender, StartupEventArgs e)
        {
            // Hooked first, so failures during the rest of startup are logged.
            AppDomain.CurrentDomain.UnhandledException += this.ComputeValue;
            string whyFailed, pathToLog;
            // If the start log cannot be created, the user sees the reason and the log's folder,
            // and the process exits with code 1 before any argument is parsed.
            if( !this._QueueStrategy.ResetInstance(null, out whyFailed, out pathToLog) )
            {
                const uint MB_ICONERROR = 0x10;
                Win32.MsgBox(
                    String.Format(T._("Can't create {0} start-log file.\nPlease, check write access for folder: \"{1}\"\n{2}\n\n"), Name,
                    Local.GetDirectoryName( pathToLog ) , whyFailed
                    ),
                    "Alert", MB_ICONERROR
                   );
                Win32.KillCurrentProcess(1);
            }

            #region CollectCmdLine
            // GetCommandLineArgs includes the executable path, so a length of 1 means no
            // parameters; with two user arguments, the message reports 3.
            this._QueueStrategy.Info(Environment.GetCommandLineArgs().Length <= 1
                ? "Started" : string.Format("Started. {0} cmd line params", Environment.GetCommandLineArgs().Length));
            this._QueueStrategy.Info("Built on " + Func.GetBuildTimeAsString());

            this._HelperStrategy = new PrintConductor.Serialization.PublisherStrategySerializer();

            ExitCode? _earlyExitCode = null;
            // Starts at 1 to skip the executable path.
            for (int i = 1; i < Environment.GetCommandLineArgs().Length; ++i)
            {
                var arg = Environment.GetCommandLineArgs()[i].ToLowerInvariant();
                // Only arguments longer than one character that start with '-' or '/' are treated
                // as switches; "/Install" is lowercased and rewritten to "-install".
                if( arg.Length > 1 )
                {
                    if( arg[ 0 ] == '-' || arg[ 0 ] == '/' )
                    {
                        #region Parse_-Params
                        //Uninstall
                        switch( arg = "-" + arg.Substring( 1 ) )
                        {
                            // Switches that finish their work set _earlyExitCode instead of
                            // exiting here, so the loop still collects the remaining arguments and
                            // the log is closed once afterwards.
                            case "-uninstall":
                            {
                                this._HelperStrategy.MoveSystem
                                    (true, this.OrderValue("?uninstall"),
                                    QueryValue()
                                 );
                                _earlyExitCode = ExitCode.Success;
                                break;
                            }
                            case "-install":
                            {//Install
                                bool activateTrial = false;
                                bool cfu = true;
                                bool noupdatesinfo = false;

                                // Scans every argument from index 0, including the executable path
                                // and the switch itself, for bare option words. Between cfu-on and
                                // cfu-off the later one wins, and noupdatesinfo overrides both
                                // below.
                                for (int j = 0; j < Environment.GetCommandLineArgs().Length; ++j)
                                {
                                    var param = Environment.GetCommandLineArgs()[j].ToLowerInvariant();
                                    switch (param)
                                    {
                                        case "activate":
                                            activateTrial = true;
                                            break;
                                        case "keep":
                                            this._HelperStrategy.m_IdentifierImporter = true;
                                            break;
                                        case "cfu-on":
                                            cfu = true;
                                            break;
                                        case "cfu-off":
                                            cfu = false;
                                            break;
                                        case "noupdatesinfo":
                                            noupdatesinfo = true;
                                            break;
                                        case "keepsfe":
                                            this._HelperStrategy.codeImporter = true;
                                            break;
                                        case "disable_cum":
                                            this._HelperStrategy._ThreadImporter = false;
                                            break;
                                    }

                                    // The value is taken from the lowercased argument, so the text
                                    // stored after "settings_from=" is lowercase.
                                    if (param.StartsWith("settings_from=", StringComparison.InvariantCultureIgnoreCase))
                                        this._HelperStrategy.m_CallbackImporter = param.Substring("settings_from=".Length);
                                }

                                if (noupdatesinfo)
                                    cfu = false;

                                this._HelperStrategy.SelectAdvisor(activateTrial, cfu, this.OrderValue("?welcome"), UserResourceShareMode.URSM_MoveSettingsOnly, UserResourceShareMode.URSM_MoveAll, true);
                                _earlyExitCode = ExitCode.Success;
                                break;
                            }
                            case "-regserver":
                            case "-unregserver":
                            {
                                _earlyExitCode = ExitCode.Success;
                                break;
                            }
                            case "-savekey":
                            {//Registration
                                var _tempRegistry = new InstanceStrategy(Name, 11, 0, true);
                                // Reads the following argument only when one exists; the outer
                                // loop still visits that argument on its next pass and adds it to
                                // getterStrategy.
                                if (i < Environment.GetCommandLineArgs().Length - 1)
                                    _tempRegistry.CollectField(Environment.GetCommandLineArgs()[i + 1]);
                                _earlyExitCode = ExitCode.Success;
                                break;
                            }
                        }

                        #endregion Parse_-Params
                    }
                }

                // Every argument is recorded: switches in their normalized form, others only
                // lowercased.
                this.getterStrategy.Add(arg);
            }

            // Any switch that completed its work ends the process here with its exit code, after
            // the log is closed.
            if( _earlyExitCode != null )
            {
                this._QueueStrategy.Close();
                Win32.KillCurrentProcess((int)_earlyExitCode.Value);
            }
            #endregion CollectCmdLine

            this._QueueStrategy.RemoveAtExit = false;
            // Message boxes built through RichMsgBox get the same window styling as the
            // application's windows.
            Controls.RichMsgBox.SetWindowStyle = this.ManageValue;

            // A failed installation check logs a fatal entry and exits with code 1.
            if (this._HelperStrategy.EnableInstance() != RC.Successful)
            {
                this._QueueStrategy.Fatal("Installation damaged");
                Win32.KillCurrentProcess(1);
            }

            this.taskStrategy = new ProducerStatusSchema(_HelperStrategy.PushTag());

            // Receives the settings object from WriterStrategy; the log entry after it records the
            // settings as loaded, before the single-instance check reads _FactoryStrategy.
            this.taskStrategy.InstantiateInstance(this._InvocationStrategy.m_DefinitionStrategy);

            this._QueueStrategy.Info("Communicator settings loaded");

            #region SingleInstanceHandling
            //Check single instance
            this.parserStrategy = new SingleAppInstance("Global\\PrintConductor.app");
            // Runs only when _FactoryStrategy is set and the named guard was opened but this
            // process is not the single instance. It then notifies the running copy through its
            // window handle and exits with code 0.
            if (this._InvocationStrategy._FactoryStrategy && this.parserStrategy.Opened && !this.parserStrategy.IsSingleInstance)
            {
                SingleAppInstance_HWND hWND = new SingleAppInstance_HWND(0x5A6B7C8D);
                hWND.IsSingleInstance();
                this._QueueStrategy.Warning("Another copy of \"Print Conductor\" is already running now. This instance will be closed");
                this.parserStrategy.NotifyRunningInstance((ulong)(long)hWND.AnotherInstanceHWND, 0);
                Win32.KillCurrentProcess(0);
            }
            #endregion SingleInstanceHandling

            // Some controls force update to framework default culture (en-US)
            FrameworkElement.LanguageProperty.OverrideMetadata(
                    typeof(FrameworkElement),
                    new FrameworkPropertyMetadata(
                            System.Windows.Markup.XmlLanguage.GetLanguage(System.Globalization.CultureInfo.CurrentCulture.IetfLanguageTag)));

            this._QueueStrategy.Info("Startup completed");
        }
        
        #region Init
        /// <summary>
        /// Styles a window: it sets colors on the window and on the shared WindowChrome_Style
        /// instance, picks caption and border sizes by window kind, and applies them with Setup.
        /// The main window gets a larger caption and border, icon size 20 and the PC_CustomCaption
        /// template; every other kind gets the smaller set.
        /// </summary>
        public void ManageValue(Window wnd, Styles.WindowChrome_Style.WindowKind wndKind)
        {
            Styles.WindowChrome_Style styler = Styles.WindowChrome_Style.Instance;

            wnd.BorderBrush = new System.Windows.Media.SolidColorBrush(Func.ToColor(0xff00417b));
            wnd.Background = new System.Windows.Media.SolidColorBrush(Func.ToColor(0xffe8f3ff));
            styler.BorderBrushActive = new System.Windows.Media.SolidColorBrush(Func.ToColor(0xff017acb));
            styler.BorderBrushInactive = new System.Windows.Media.SolidColorBrush(Func.ToColor(0xff003d65));
            styler.CaptionBrush = new System.Windows.Media.SolidColorBrush(Func.ToColor(0xff00417b));

            switch (wndKind)
            {
                case Styles.WindowChrome_Style.WindowKind.Main:
                    styler.CaptionHeight = 34;
                    styler.CaptionTextSize = 24;
                    styler.BorderThickness = new Thickness(5);
                    styler.IconWidth = styler.IconHeight = 20;
                    // A missing resource, or one of another type, gives null through the as cast.
                    styler.CustomCaptionText = this.Resources["PC_CustomCaption"] as DataTemplate;
                    break;
                default:
                    styler.CaptionHeight = 26;
                    styler.CaptionTextSize = 18;
                    styler.BorderThickness = new Thickness(3);
                    break;
            }

            styler.IconSource = this.Resources["PCLogo"] as ImageSource;
            styler.IconMargin = new Thickness(1, 0, 0, 4);

            styler.Setup(wnd, wndKind);
            // ClearType rendering with Display formatting; these TextOptions attached properties
            // inherit down to the window's contents.
            System.Windows.Media.TextOptions.SetTextRenderingMode(wnd, System.Windows.Media.TextRenderingMode.ClearType);
            System.Windows.Media.TextOptions.SetTextFormattingMode(wnd, System.Windows.Media.TextFormattingMode.Display);
        }
        #endregion Init
    }
}
