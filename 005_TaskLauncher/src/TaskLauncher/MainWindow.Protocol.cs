using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Interop;

using Utils;
using CaldaZa.ITaskProc;
using TaskProcessor;

namespace TaskLauncher
{
    /// <summary>
    /// The exchange with the app (TaskProcessor.Communicator.DataTransfer): every message carries
    /// the sender's window handle in wParam. The task process announces itself with
    /// WM_NOTIFY_OWNER_IAMREADY, answers WM_HOW_ARE_YOU with HOW_ARE_YOU_REPLY while idle, takes
    /// each query as WM_COPYDATA holding INI text and answers it by WM_COPYDATA, the return code
    /// in dwData (rc_NoErr_CallbackData for progress on the way). WM_RELEASE_ALL ends it.
    /// </summary>
    public partial class MainWindow
    {
        const int WM_COPYDATA = 74;

        readonly IntPtr hostWindow;
        IntPtr window;
        bool busy;
        bool releasePending;

        /// <summary>Makes the window's handle, starts CaldaZa and tells the app it is ready.</summary>
        internal void Start()
        {
            window = new WindowInteropHelper(this).EnsureHandle();
            HwndSource.FromHwnd(window).AddHook(OnWindowMessage);
            con.Print(string.Format("TaskProcessor: host window {0}\n", hostWindow));
            InitTaskProc();
            if (hostWindow != IntPtr.Zero)
                NativeMethods.SendMessage(hostWindow, Common.WM_NOTIFY_OWNER_IAMREADY, window, hostWindow);
        }

        IntPtr OnWindowMessage(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if (wParam != hostWindow)
                return IntPtr.Zero;
            switch (msg) {
                case Common.WM_HOW_ARE_YOU:
                    handled = true;
                    return busy ? IntPtr.Zero : (IntPtr)Common.HOW_ARE_YOU_REPLY;
                case WM_COPYDATA:
                    handled = true;
                    if (busy)
                        return IntPtr.Zero;
                    var cds = (NativeMethods.COPYDATASTRUCT)Marshal.PtrToStructure(lParam, typeof(NativeMethods.COPYDATASTRUCT));
                    string query = Marshal.PtrToStringUni(cds.lpData, cds.cbData / sizeof(char));
                    // The app's SendMessage returns at once; the query runs after it, while the app
                    // waits for the reply and pumps its messages.
                    busy = true;
                    Dispatcher.BeginInvoke(new Action(() => RunQuery(query)));
                    return (IntPtr)1;
                case Common.WM_RELEASE_ALL:
                    handled = true;
                    // A query that pumps messages while it runs finishes before CaldaZa goes.
                    if (busy)
                        releasePending = true;
                    else
                        Dispatcher.BeginInvoke(new Action(ReleaseAll));
                    return IntPtr.Zero;
            }
            return IntPtr.Zero;
        }

        void RunQuery(string query)
        {
            string result = "";
            string errorDetails = "";
            ERetcode rc;
            log.OpenJobLog();
            try {
                var ini = new IniFile();
                // An empty INI (the app's loading message with no helper enabled) loads as nothing.
                bool empty = query.Trim('\uFEFF', '\0', ' ', '\r', '\n').Length == 0;
                rc = ini.LoadFromString(query) || empty ? Dispatch(ini, query, ref result, ref errorDetails) : ERetcode.rc_BadData;
            }
            catch (Exception ex) {
                errorDetails += ex.ToString();
                rc = ERetcode.rc_InternalError;
            }
            if (rc != ERetcode.rc_Ok)
                log.Error(Func.GetErrorCodeString(rc) + "\n" + errorDetails + "\n");
            log.Close();
            Reply(rc, BuildReply(rc, result, errorDetails));
            busy = false;
            if (releasePending)
                ReleaseAll();
        }

        /// <summary>
        /// The reply is the result INI the verb wrote, or a [Result] with the return code only; error
        /// details go with it as a UTF-16 blob, where DataTransfer reads them (section and key from
        /// the same string holder).
        /// </summary>
        static string BuildReply(ERetcode rc, string result, string errorDetails)
        {
            var reply = new IniFile();
            if (result.IsNullOrEmpty() || !reply.LoadFromString(result))
                reply.SetInt(Common.sn_Result, Common.en_Retcode, (int)rc);
            if (!errorDetails.IsNullOrEmpty())
                reply.SetBlob(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84728), qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(90512), Encoding.Unicode.GetBytes(errorDetails));
            return reply.ToString();
        }

        static readonly string[] settingsSections = { "setting", "loading", TaskProcessor.Communicator.Tags.GLOBAL_SETTINGS, "CAD", TaskProcessor.Communicator.__Res.GetString("TaskInvoker_Settings_Section") };

        /// <summary>
        /// Takes the query to the call its [Query] Verb names, or the app's info, format or print
        /// command (MainWindow.Commands.cs). A message without either is taken as settings when it holds
        /// a settings section or nothing (the app's loading message when it enables no helper);
        /// anything else is an unknown command.
        /// </summary>
        ERetcode Dispatch(IniFile ini, string query, ref string result, ref string errorDetails)
        {
            string cmd = GetCommand(query);
            if (!cmd.IsNullOrEmpty()) {
                con.Print(cmd + ": " + ini.GetString("", "filepath", "") + "\n");
                return RunCommand(cmd, ini, ref result, ref errorDetails);
            }
            if (ini.GetString("GENERAL", "cmdName", "") == "formats")
                return RunFormatsCommand(ini, ref result);
            if (ini.GetString(TaskProcessor.Communicator.Tags.Command, TaskProcessor.Communicator.Tags.fileName, "") == TaskProcessor.Communicator.Tags.PRINT_CMD)
                return RunPrintCommand(ini, ref result, ref errorDetails);
            if (ini.GetString(TaskProcessor.Communicator.Tags.Command, TaskProcessor.Communicator.Tags.fileName, "") == TaskProcessor.Communicator.Tags.PRINT_FILE_HELPERS_CMD)
                return RunPrintHelpersCommand(ref result, ref errorDetails);
            if (ini.GetString(TaskProcessor.Communicator.Tags.Command, TaskProcessor.Communicator.Tags.fileName, "") == TaskProcessor.Communicator.Tags.PRINT_FLIST_CMD)
                return RunPrintListCommand(ini, ref result, ref errorDetails);
            if (ini.SectionExists(TaskProcessor.Communicator.__Res.GetString("TaskIni_rqst_Section")))
                return RunConvertCommand(ini, ref result, ref errorDetails);
            string verb = ini.GetString(Common.sn_Query, Common.en_Verb, "");
            con.Print(verb.IsNullOrEmpty() ? "Settings\n" : verb + ": " + ini.GetString(Common.sn_Query, Common.en_Filepath, "") + "\n");
            switch (verb) {
                case "":
                    var sections = ini.EnumSections() ?? new List<string>();
                    if (sections.Count > 0 && !settingsSections.Any(ini.SectionExists)) {
                        errorDetails += "No [Query] Verb in a query of sections " + string.Join(", ", sections);
                        return ERetcode.rc_UndefinedAction;
                    }
                    return ApplySettings(ini, ref result, ref errorDetails);
                case "PrintFile":
                    return Pw.PrintFile(ini, ref result, ref errorDetails);
                case "GetPrintFormats":
                    return Pw.GetPrintFormats(ini, ref result, ref errorDetails);
                case "ConvertFile":
                    return ConvertFileQuery(ini, ref result, ref errorDetails);
                case "SetConvertSettings":
                    Cfw.SetConvertSettings(ini, ref result, ref errorDetails);
                    return ERetcode.rc_Ok;
                case "GetConversionsForFormat":
                    return GetConversionsForFormatQuery(ini, ref result);
                case "ExtractContent":
                    return ExtractContentQuery(ini, ref result);
                case "GetAttachmentsCount":
                    return GetAttachmentsCountQuery(ini, ref result);
                case "GetFileMetadata":
                    return GetFileMetadataQuery(ini, ref result, ref errorDetails);
                default:
                    errorDetails += "Unknown verb \"" + verb + "\"";
                    return ERetcode.rc_UndefinedAction;
            }
        }

        ERetcode ConvertFileQuery(IniFile ini, ref string result, ref string errorDetails)
        {
            var outFiles = new List<string>();
            ERetcode rc = ConvertFile(ini, outFiles, ref errorDetails, out List<Archive.Entry> extracted);
            var res = new IniFile();
            res.SetInt(Common.sn_Result, Common.en_Retcode, (int)rc);
            SetFileList(res, outFiles);
            if (extracted != null)
                res.SetStringList(Common.sn_Result, "Attachments", extracted.Select(x => x.path).ToList());
            result = res.ToString();
            return rc;
        }

        /// <summary>Output files go to [Result] as F_0, F_1 ..., where the app reads a conversion's output.</summary>
        static void SetFileList(IniFile res, List<string> files)
        {
            for (int i = 0; i < files.Count; i++)
                res.SetString(Common.sn_Result, "F_" + i, files[i]);
        }

        /// <summary>[Result] F_&lt;source type&gt; lists the helpers that convert it to [Query] OutFormat.</summary>
        ERetcode GetConversionsForFormatQuery(IniFile ini, ref string result)
        {
            FileType dst = Func.GetFileType(ini, Common.sn_Query, Common.en_OutFormat, fileInfo);
            ERetcode rc = Cfw.GetConversionsForFormat(dst, out List<Tuple<FileType, List<EHelperID>>> srcFormats);
            var res = new IniFile();
            res.SetInt(Common.sn_Result, Common.en_Retcode, (int)rc);
            if (srcFormats != null)
                foreach (var f in srcFormats)
                    res.SetEnumList(Common.sn_Result, "F_" + f.Item1, f.Item2);
            result = res.ToString();
            return rc;
        }

        ERetcode ExtractContentQuery(IniFile ini, ref string result)
        {
            ERetcode rc = ExtractContent(ini, out List<Archive.Entry> files);
            var res = new IniFile();
            res.SetInt(Common.sn_Result, Common.en_Retcode, (int)rc);
            if (files != null)
                SetFileList(res, files.Select(x => x.path).ToList());
            result = res.ToString();
            return rc;
        }

        ERetcode GetAttachmentsCountQuery(IniFile ini, ref string result)
        {
            string filepath = ini.GetString(Common.sn_Query, Common.en_Filepath, "");
            var res = new IniFile();
            res.SetInt(Common.sn_Result, Common.en_Retcode, (int)ERetcode.rc_Ok);
            res.SetInt(Common.sn_Result, "AttachmentsCount", GetAttachmentsCount(filepath, ini));
            result = res.ToString();
            return ERetcode.rc_Ok;
        }

        /// <summary>The metadata read by CaldaZa goes to the section of its kind, as key = value.</summary>
        ERetcode GetFileMetadataQuery(IniFile ini, ref string result, ref string errorDetails)
        {
            ERetcode rc = GetFileMetadata(ini, out List<FileMetadataBase> metadata, ref errorDetails);
            var res = new IniFile();
            res.SetInt(Common.sn_Result, Common.en_Retcode, (int)rc);
            WriteMetadata(metadata, res);
            result = res.ToString();
            return rc;
        }

        void Reply(ERetcode rc, string text)
        {
            if (hostWindow == IntPtr.Zero)
                return;
            byte[] bytes = Encoding.Unicode.GetBytes(text);
            IntPtr data = Marshal.AllocHGlobal(Math.Max(bytes.Length, 1));
            try {
                Marshal.Copy(bytes, 0, data, bytes.Length);
                var cds = new NativeMethods.COPYDATASTRUCT {
                    dwData = (IntPtr)(int)rc,
                    cbData = bytes.Length,
                    lpData = data,
                };
                NativeMethods.SendMessage(hostWindow, WM_COPYDATA, window, ref cds);
            }
            finally {
                Marshal.FreeHGlobal(data);
            }
        }

        /// <summary>
        /// CaldaZa's progress, passed on as a callback message: [Callback] Progress (0..1 over the
        /// whole task, grains weighted by their duration), Position (page index, page count) and
        /// State (the running procedure). Returning true lets the task go on.
        /// </summary>
        bool OnTaskProcCallback(CDataCallback data)
        {
            var clb = new IniFile();
            decimal progress = -1M;
            if (data.grains.Count > 0 && data.nGrain >= 0 && data.nGrain < data.grains.Count) {
                progress = data.grains.Take(data.nGrain).Sum(g => g.duration);
                if (data.nGrainPages > 0)
                    progress += data.grains[data.nGrain].duration * data.nPage / data.nGrainPages;
                clb.SetInt("Callback", "State", (int)data.grains[data.nGrain].pid);
            }
            clb.SetFloat("Callback", "Progress", progress);
            clb.SetInt("Callback", "Position", data.nPage, 0);
            clb.SetInt("Callback", "Position", data.nGrainPages, 1);
            Reply(ERetcode.rc_NoErr_CallbackData, clb.ToString());
            return true;
        }

        /// <summary>Releases CaldaZa, tells the app and ends the process.</summary>
        void ReleaseAll()
        {
            ReleaseTaskProc();
            log.Close();
            if (hostWindow != IntPtr.Zero)
                NativeMethods.SendMessage(hostWindow, Common.WM_NOTIFY_OWNER_IAMCLOSING, window, IntPtr.Zero);
            Application.Current.Shutdown();
        }
    }
}
