using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;

using Utils;
using CaldaZa.ITaskProc;
using TaskProcessor;

namespace TaskLauncher
{
    /// <summary>
    /// The window of the task process. It holds CaldaZa's task processor (tpImpl), the two wrappers
    /// that drive it (Cfw for conversions, PrintWrapper for printing), the job log the app merges
    /// after each command (log) and the screen log (con). Its handle is the address the app sends
    /// its messages to (MainWindow.Protocol.cs).
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// The job log: a file the app names in [setting] logFilepath, open while one query runs
        /// and closed before the reply, since the app appends it to its own log and deletes it
        /// then. CaldaZa logs into a file of its own (tpLogFilepath), which is cleared before each
        /// CaldaZa call and copied into the job log after it.
        /// </summary>
        internal class TPLog : Logger
        {
            internal string logFilepath;
            internal string tpLogFilepath;

            internal TPLog()
            {
                Loc = Location.customFileLocation;
                DupFilenameMode = DuplicateFilenameMode.OverwriteExistingLog;
                HistoryDepth = 0;
            }

            internal void OpenJobLog()
            {
                if (!logFilepath.IsNullOrEmpty())
                    Open(logFilepath);
            }

            internal void ClearTPLog()
            {
                Func.DeleteFile(tpLogFilepath);
            }

            internal void AppendTPLog(ERetcode rc)
            {
                if (rc != ERetcode.rc_Ok)
                    Error("TaskProc: " + Func.GetErrorCodeString(rc) + "\n");
                if (File.Exists(tpLogFilepath))
                    AppendFrom(tpLogFilepath);
            }

            internal void AppendTPLog_IfVerbose(ERetcode rc)
            {
                if (VerbosityLevel == Verbosity.Verbose)
                    AppendTPLog(rc);
            }
        }

        internal TPLog log = new TPLog();
        internal Utils.Console con;
        internal ITaskProc tpImpl;
        internal HashSet<EHelperID> disabledHelpers = new HashSet<EHelperID>();
        internal string tempFolderPath = Path.GetTempPath();
        internal FilesInfo fileInfo = new FilesInfo();
        int timeoutMs = Common.defaultTimeout;
        /// <summary>CaldaZa's ABCpdf helper is on unless the app's list of enabled helpers leaves it out.</summary>
        bool useABC = true;

        ConvertFileWrapper cfw;
        PrintWrapper pw;

        /// <summary>Made on first use, after the settings of the app's first messages.</summary>
        internal ConvertFileWrapper Cfw
        {
            get { return cfw ?? (cfw = new ConvertFileWrapper()); }
        }

        internal PrintWrapper Pw
        {
            get { return pw ?? (pw = new PrintWrapper()); }
        }

        public MainWindow(IntPtr hostWindow)
        {
            InitializeComponent();
            this.hostWindow = hostWindow;
            con = new Utils.Console(Console_txt);
            // Closing the window ends the process as WM_RELEASE_ALL does.
            Closed += (s, e) => { if (tpImpl != null) ReleaseAll(); };
        }

        internal IEnumerable<EHelperID> GetEnabledHelperIdList()
        {
            return Enum.GetValues(typeof(EHelperID)).Cast<EHelperID>().Where(x => !disabledHelpers.Contains(x));
        }

        /// <summary>
        /// (Re)starts CaldaZa with the current temp folder, timeout and ABCpdf switch; its own log
        /// goes beside the temp files. Its loading settings start from the task process's defaults
        /// and are kept over a restart. The wrappers ask CaldaZa about its helpers, so they are made
        /// anew.
        /// </summary>
        void InitTaskProc()
        {
            tpImpl?.Release();
            log.tpLogFilepath = LongPath.Combine(tempFolderPath, "TaskProc.log");
            var gs = new CGlobalSettings {
                Callback = OnTaskProcCallback,
                m_bUseABC = useABC,
                m_sLogFilePath = log.tpLogFilepath,
                m_sTempFolderPath = tempFolderPath,
                nTimeoutInMilliseconds = timeoutMs,
            };
            var loadingSettings = tpImpl?.LoadingSettings ?? TaskProcSettings.Defaults();
            tpImpl = new CaldaZa.CTaskProc();
            tpImpl.Init(gs);
            tpImpl.LoadingSettings = loadingSettings;
            cfw = null;
            pw = null;
        }

        void ReleaseTaskProc()
        {
            tpImpl?.Release();
            tpImpl = null;
        }

        /// <summary>
        /// A message without a verb carries settings: the app's start-up [setting] (temp folder,
        /// job log, verbosity, timeout) with its [GLOBAL_SETTINGS], and its loading message:
        /// [loading] (the enabled helpers; ABCpdf among them turns CaldaZa's ABCpdf helper on) with
        /// the format options of its converter (TaskProcSettings.MapAppSettings).
        /// </summary>
        ERetcode ApplySettings(IniFile ini, ref string result, ref string errorDetails)
        {
            bool restart = false;
            if (ini.SectionExists("setting")) {
                string temp = ini.GetString("setting", "tempFolderPath", "");
                if (!temp.IsNullOrEmpty() && temp != tempFolderPath) {
                    Func.CreateFolder(temp);
                    tempFolderPath = temp;
                    restart = true;
                }
                log.logFilepath = ini.GetString("setting", "logFilepath", log.logFilepath);
                log.VerbosityLevel = ini.GetEnum("setting", "log_verbosity", log.VerbosityLevel);
                int timeout = ini.GetInt("setting", "pluginDeadTimeMs", timeoutMs);
                if (timeout != timeoutMs) {
                    timeoutMs = timeout;
                    restart = true;
                }
            }
            var enabled = ini.GetEnumList<HelperId>("loading", "enabledHelpers");
            if (enabled != null) {
                SetDisabledHelpers(GetAllHelperIds().Where(x => !enabled.Contains((HelperId)x)));
                if (enabled.Contains(HelperId.ABCPDF) != useABC) {
                    useABC = !useABC;
                    restart = true;
                }
            }
            if (restart)
                InitTaskProc();
            TaskProcSettings.MapAppSettings(ini, tpImpl.LoadingSettings);
            return ERetcode.rc_Ok;
        }

        static IEnumerable<EHelperID> GetAllHelperIds()
        {
            return Enum.GetValues(typeof(EHelperID)).Cast<EHelperID>();
        }

        void SetDisabledHelpers(IEnumerable<EHelperID> helpers)
        {
            var set = new HashSet<EHelperID>(helpers);
            if (set.SetEquals(disabledHelpers))
                return;
            disabledHelpers = set;
            // The wrappers keep the helper lists they were made with.
            cfw = null;
            pw = null;
        }
    }
}
