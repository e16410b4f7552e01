/*
 * Drives a helper plugin process by exchanging INI-formatted text through the DataTransfer base.
 * Setup makes a unique temp folder with a log subfolder, and the settings methods read and write
 * dead time, message sizes, enabled helpers and per-extension extractor program lists. Each
 * request method builds an IniFile whose unnamed section holds __hid_cmd__ and passes it to
 * SendCommand. SendCommand claims the single busy slot, runs PrepareToWork, executes the command
 * and reloads the same IniFile with the reply. The caller then merges and deletes the plugin log
 * file and reads results from named reply sections.
 */
using Utils;
using static Utils.Archive;
using Utils.Controls;
using Utils.Localization;
using static Utils.Func;

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace TaskProcessor.Communicator
{
    public partial class Communicator : DataTransfer
    {
        // private
        private string tempFolderPath = null; // will be terminated due to Cleanup
        /// <summary>
        /// Busy flag for the one command allowed in flight; it is set under executorLock in
        /// SendCommand and cleared when that command ends, and Busy exposes it so request methods
        /// can refuse early.
        /// </summary>
        protected volatile bool executorDoing = false;
        private readonly object executorLock = new object();

        // internal
        internal volatile bool takeLogFromPlugin = false;
        /// <summary>
        /// Built in Setup as &lt;temp&gt;\log\pluginlog.txt and sent to the plugin in
        /// PrepareToWork; each request appends this file to the logger and then deletes it.
        /// </summary>
        protected string logTPFilepath = null; // set it, if want to collect verbosed log

        /// <summary>
        /// Held in minutes and multiplied by 60000 wherever milliseconds are needed, so the default
        /// 5 becomes 300000.
        /// </summary>
        private int pluginDeadTimeMin = 5;
        private int pluginMaxMessageSize = 512;
        private int pluginMaxTransactionSize = 4096;

        internal bool noKillSocketOnBadDeal = false;
        internal bool noKillerJobOfProcess = false;
        internal HashSet<HelperId> enabledHelpers = new HashSet<HelperId>();
        /// <summary>
        /// Maps a lowercase extension taken from an "extractor_" entry name (".7Z" becomes ".7z")
        /// to a string list whose first element must be non-empty for the entry to be kept.
        /// </summary>
        internal Dictionary<string, List<string>> extractorApps = new Dictionary<string, List<string>>();

        // public

        public string TempFolderPath { get => tempFolderPath; private set => tempFolderPath = value; }

        /// <summary>
        /// Only a snapshot: SendCommand still rechecks under the lock, so a false result here does
        /// not reserve the helper.
        /// </summary>
        public bool Busy => executorDoing;

        /// Constructor...
        public Communicator()
        {
            // Sets the same defaults as the field initializers, so a new instance starts with 5
            // minutes, 512 and 4096 before any settings are loaded.
            pluginDeadTimeMin = 5;
            pluginMaxMessageSize = 512;
            pluginMaxTransactionSize = 4096;
            enabledHelpers = new HashSet<HelperId>();
            extractorApps = new Dictionary<string, List<string>>();
        }

        /// <summary>
        /// Arms the one-time send of the loading settings (helpers and extractor lists) that
        /// PrepareToWork does before the next command.
        /// </summary>
        protected override Utils.ERetcode OnLoad()
        {
            takeLogFromPlugin = true;
            return Utils.ERetcode.rc_Ok;
        }

        /// <summary>
        /// Must run before the first request, because PrepareToWork sends TempFolderPath and
        /// logTPFilepath to the plugin and the request methods read the log file from that path.
        /// </summary>
        public virtual void Setup(
            string AppName,
            Utils.Logger log,
            bool tlVisible = false) // to avoid plugin stuck
        {
            // A fresh folder under the system temp path, named from AppName; Cleanup deletes it,
            // so nothing in it outlives the instance.
            TempFolderPath = Func.GetUniqueFolder(Path.GetTempPath(), AppName, true);

            // setup plugin
            string logTmpFilepath = TempFolderPath + "\\log";
            logTPFilepath = logTmpFilepath + "\\pluginlog.txt";
            Utils.Func.CreateFolder(logTmpFilepath);

            // The dead time is passed in milliseconds; with the default 5 minutes this is 300000.
            Set(log,
                "TaskProcessor",
                false,
                pluginDeadTimeMin * 60000,
                tlVisible);
        }

        /// Stop
        public void Cleanup()
        {
            // stop
            Clear();

            // delete locations
            Func.DeleteFolder(TempFolderPath);
        }

        /// <summary>
        /// Values are read in a fixed order: the numeric limits and helpers first, then extractor
        /// lists from the blob, then plain entries in the section, so a plain entry overwrites a
        /// blob entry for the same extension.
        /// </summary>
        public virtual void LoadCommunicatorSetting(Utils.IniFile ini, string section, bool iniFileReadenOk)
        {
            // Each value falls back to the default given here (5, 512, 4096) when the key is
            // absent; the stored value is in minutes even though the key name ends in Ms.
            pluginDeadTimeMin = ini.GetInt(section, "pluginDeadTimeMs", 5, 0);
            pluginMaxMessageSize = ini.GetInt(section, "pluginMaxMessageSize", 512, 0);
            pluginMaxTransactionSize = ini.GetInt(section, "pluginMaxTransactionSize", 4096, 0);

            // Cleared first so helpers from an earlier load do not survive; a missing list leaves
            // the set empty because of the null-conditional ForEach.
            enabledHelpers.Clear();
            ini.GetEnumList<HelperId>(section, "enabledHelpers")?.ForEach(AddEnabledHelper);

            extractorApps.Clear();
            // When the ini could not be read, the built-in ".7Z" list is written into the section,
            // so the plain-entry loop below picks it up as key ".7z".
            if (iniFileReadenOk == false)
            {
                ini.SetStringList(section, "extractor_.7Z", new List<string>() {
                "7z", "7z.exe", "7z.exe",
                "%APPS%\\7-Zip\\7z.exe",
                "9ce58875d1ee2760de9b64948e16ce7157f784e739c7a07e119889edec2d3cfb",
                "7za", "7za.exe", "1e2c626b0a010836fe05ed046479d5c7f65a209ec034911de3a84109b4b357bd",
                "21212aafe2c1a210289bd9e8b09df8503b23d3ad79a2e2681eee1107ad96052b",
                "4121aea0aa837917549cf0d4d42d0b7988e3ef235b61ed07b56a7f48a38cefaa",
                "1928b6afd10eea9cf8c25f7ba4d8fbac88452c2ef15dfb91b6d787d681a9c74d"
            });
            }

            byte[] extractorApps_data;
            // The blob holds a whole ini text encoded as UTF-16 (Encoding.Unicode), with entries
            // in an "extractor_Data" section, the section and name prefix used by the sub-grid in
            // FillPluginParameters_ManualInput.
            if ((extractorApps_data = ini.GetBlob(section, "extractor_Data")) != null)
            { // update from string
                if ((IniFile.FromString(System.Text.Encoding.Unicode.GetString(extractorApps_data)) is IniFile apps_data))
                {
                    apps_data.EnumNames("extractor_Data", "extractor_")?.ForEach(name =>
                    {
                        if (name.Length > 10 && apps_data.GetStringList("extractor_Data", name) is List<string> value && !(value.IsNullOrEmpty() || value[0].IsNullOrEmpty()))
                        {
                            // "extractor_" is 10 characters, so "extractor_.PDF" gives the key
                            // ".pdf"; the length check above rejects a name that is only the
                            // prefix.
                            string fileExt = name.Substring(10).ToLowerInvariant();
                            extractorApps[fileExt] = value;
                        }
                    });
                }
            }

            // update from file
            List<string> al = ini.EnumNames(section, "extractor_");
            // Same filter as the blob case; names whose list is empty or starts with an empty
            // string are skipped and keep any value set from the blob.
            if (al != null && al.IsNullOrEmpty() == false)
            {
                foreach (string name in al)
                {
                    // The name must be longer than the "extractor_" prefix; the rest, in lower
                    // case, becomes the key.
                    if (ini.GetStringList(section, name) is List<string> value && value.IsNullOrEmpty() == false && value[0].IsNullOrEmpty() == false && name.Length > 10)
                    {
                        string fileExt = name.Substring(10).ToLowerInvariant();
                        extractorApps[fileExt] = value;
                    }
                }
            }
        }

        /// <summary>
        /// Writes the extractor lists as plain "extractor_" entries, which LoadCommunicatorSetting
        /// reads back through its plain-entry loop; the dead time is written in minutes under the
        /// same key it is read from.
        /// </summary>
        public virtual void SaveCommunicatorSetting(Utils.IniFile ini, string section)
        {
            ini.SetEnumList(section, "enabledHelpers", enabledHelpers.ToList());
            ini.SetInt(section, "pluginDeadTimeMs", pluginDeadTimeMin, nullDefault: 0);
            ini.SetInt(section, "pluginMaxMessageSize", pluginMaxMessageSize, nullDefault: 0);
            ini.SetInt(section, "pluginMaxTransactionSize", pluginMaxTransactionSize, nullDefault: 0);
            foreach (var k in extractorApps)
            {
                ini.SetStringList(section, "extractor_" + k.Key, k.Value);
            }
        }

        protected virtual void OnAbnormalExit(string reason)
        {
        }

        protected virtual void OnFillGlobalSettings(Utils.IniFile ini)
        {
        }

        /// <summary>
        /// Fills the loading-mode ini that PrepareToWork sends once after OnLoad; everything goes
        /// into the fixed "loading" section, one "extractor_" entry per extension.
        /// </summary>
        protected virtual void OnFillLoadingSettings(Utils.IniFile ini)
        {
            // add helpers list
            ini.SetEnumList<HelperId>("loading", "enabledHelpers", enabledHelpers.ToList());

            // update helpers data
            foreach (var k in extractorApps)
            {
                ini.SetStringList("loading", "extractor_" + k.Key, k.Value);
            }
        }

        /// <summary>
        /// Builds the property editors for the "adv" section; values shown come from the given ini
        /// with the same defaults used elsewhere (5, 512, 4096).
        /// </summary>
        internal void FillPluginParameters_ManualInput(
            PropertyItemList a,
            in IniFile from)
        {
            // Dead time in minutes: default 5, range 1 to int.MaxValue, step 1.
            a.AddLongUpDown(null, "adv", "pluginDeadTimeMs",
                T._("pluginDeadTimeMs", ""), from.GetInt("adv", "pluginDeadTimeMs", 5, 0),
                5L, 1L, 2147483647L, 1L, PropertyManagerID.FORMAT_DURATION_MIN);
            // Chunk size in KB: default 512, range 1 to 8192, step 64; the transaction size below
            // allows 1 up to long.MaxValue in steps of 1024.
            a.AddLongUpDown(null, "adv", "pluginMaxMessageSize",
                T._("Adv. Chunk", ""), from.GetInt("adv", "pluginMaxMessageSize", 512, 0),
                512L, 1L, 8192L, 64L, PropertyManagerID.FORMAT_DATA_KB);
            a.AddLongUpDown(null, "adv", "pluginMaxTransactionSize",
                T._("Adv. Transaction", ""), from.GetInt("adv", "pluginMaxTransactionSize", 4096, 0),
                4096L, 1L, long.MaxValue, 1024L, PropertyManagerID.FORMAT_DATA_KB);
            // One picker per known extension; an extension with a stored list starts with that
            // list, any other starts empty (null).
            var extAppSubGrid = new PropertyItemList();
            foreach (string se in FilesInfo.EnumAllExtensions())
            {
                string caption = se.ToUpperInvariant();
                if (extractorApps.ContainsKey(se))
                {
                    extAppSubGrid.AddTextEditorPicker(null, "extractor_Data", "extractor_" + se, caption, extractorApps[se]);
                }
                else
                {
                    extAppSubGrid.AddTextEditorPicker(null, "extractor_Data", "extractor_" + se, caption, null);
                }
            }
            // The sub-grid result is a new IniFile whose "extractor_Data" section is what
            // makeTitle summarises.
            a.AddSubGrid(null, "adv", "extractor_Data",
                T._("List of conversation programs", ""), extAppSubGrid,
                result:
                new IniFile(),
                makeTitle: (iniData) =>
                {
                    // The summary lists each extension with a non-empty first value as "NAME: a,
                    // b. "; once the text passes 300 characters "... " is added and the loop
                    // stops.
                    string textInfo = "";
                    var extList = iniData.EnumNames("extractor_Data", "extractor_");
                    if (extList != null)
                    {
                        foreach (string extName in extList)
                        {
                            var value = iniData.GetStringList("extractor_Data", extName);
                            if (!(value.IsNullOrEmpty() || value[0].IsNullOrEmpty()))
                            {
                                textInfo += extName.Substring(2).ToUpperInvariant() + ": ";
                                foreach (string filepath in value)
                                {
                                    textInfo += filepath;
                                    if (filepath != value.Last())
                                    {
                                        textInfo += ", ";
                                    }
                                }
                                textInfo += ". ";
                                if (textInfo.Length > 300)
                                {
                                    textInfo += "... ";
                                    break;
                                }
                            }
                        }
                    }
                    return textInfo;
                });
        }

        /// <summary>
        /// For all procedures it is mandatory to check returned code. <paramref name="cmd"/> can be rewritten. 
        /// </summary>
        /// <param name="cmd">in - __hid_cmd__ value; out - result</param>
        public ERetcode SendCommand(IniFile cmd)
        {
            // Returns before connecting, so a call made while another command runs never touches
            // the helper. The check and the set are one step under the lock, so of two calls at
            // the same time only one goes on; executorDoing is cleared when the command ends.
            lock (executorLock)
            {
                if (executorDoing)
                    return ERetcode.rc_ProcessBusy;
                executorDoing = true;
            }

            // connect
            ERetcode ret;
            if ((ret = PrepareToWork()) != ERetcode.rc_Ok)
            {
                executorDoing = false;
                return ret;
            }

            // send command to plugin
            ret = ERetcode.rc_PluginTerminatedUnexpectedly;
            // If Execute throws, ret keeps rc_PluginTerminatedUnexpectedly, so the caller still
            // gets a failure code and the busy flag is released in finally.
            try
            {
                ret = base.Execute(cmd.ToString(), out string result);

                // overwrite cmd
                cmd.Clear();
                // cmd is cleared before the reply is loaded, so an empty reply leaves cmd empty
                // rather than still holding the request.
                if (!result.IsNullOrEmpty())
                {
                    cmd.LoadFromString(result);
                }

            }
            catch (Exception e)
            {
                log?.Error("TaskProcessor SendCommand reports: " + e.Message + "\n");
            }
            finally
            {
                executorDoing = false;
            }
            return ret;
        }

        /// <summary>
        /// Resolution takes two steps: the extension is looked up directly, and if FilesInfo does
        /// not know it, the extractor lists are searched for an entry containing the extension and
        /// the owning key's type is used instead.
        /// </summary>
        public ERetcode GetFileType(string filepath, FilesInfo fi, out FileType result)
        {
            result = FileType.Unknown;

            string fileExt = Path2.GetExtLower(filepath);
            if (fileExt == null)
                return ERetcode.rc_InvalidParameter;

            // get raw file type, using neutral file extensions
            var ret = fi.GetFileType(fileExt, out result);
            if (ret != ERetcode.rc_Ok)
            {
                // converter?
                foreach (var k in extractorApps)
                {
                    // The first matching list in dictionary order wins; if its key also maps to
                    // Unknown the result is rc_UnsupportedFileType.
                    if (k.Value.Contains(fileExt))
                    {
                        fi.GetFileType(k.Key, out result);
                        return result == FileType.Unknown ? ERetcode.rc_UnsupportedFileType : ERetcode.rc_Ok;
                    }
                }
                return ERetcode.rc_UnsupportedFileType;
            }

            return ret;
        }

        /// <summary>
        /// Sends NCMD_GET_FROM_XLS with the source path, output ini path and header list; the
        /// plugin writes its output itself, so only the return code comes back here.
        /// </summary>
        public virtual ERetcode ConvertExcelToIniFile(string filepath, string outIniFilepath, List<string> headers)
        {
            // Early exit before any ini is built; SendCommand would also return rc_ProcessBusy.
            if (this.Busy)
                return ERetcode.rc_ProcessBusy;

            IniFile ini = new IniFile();
            ini.SetString("", "__hid_cmd__", NCMD_GET_FROM_XLS, nullDefault: 0);
            ini.SetString("", "filepath", filepath, nullDefault: 0);
            ini.SetString("", "outIniFilepath", outIniFilepath, nullDefault: 0);
            ini.SetStringList("", "headers", headers);

            var ret = SendCommand(ini);

            // The plugin's log is merged into the logger and the file deleted after every command,
            // success or not, so the next command's log starts fresh.
            this.log?.AppendFrom(this.logTPFilepath);
            DeleteFile(this.logTPFilepath);

            if (ret == ERetcode.rc_Ok)
            {
                this.log?.Ok("Econverted, ");
            }
            else
            {
                this.log?.Error("failed " + GetErrorCodeString(ret) + "\n");
            }

            this.log?.Log("\n");
            return ret;
        }

        /// What information for plog generator we can entract
        public virtual ERetcode GetFileMetadata(string filepath, in List<string> srcPwd, string metadataSectionName, out Dictionary<string, string> meta)
        {
            meta = null;
            if (this.Busy)
                return ERetcode.rc_ProcessBusy;

            IniFile ini = new IniFile();
            ini.SetString("", "__hid_cmd__", NCMD_GET_FILE_METADATA, nullDefault: 0);
            ini.SetString("", "filepath", filepath, nullDefault: 0);
            ini.SetStringList("", "srcPwd", srcPwd);

            var ret = SendCommand(ini);

            this.log?.AppendFrom(this.logTPFilepath);
            DeleteFile(this.logTPFilepath);

            if (ret == ERetcode.rc_Ok)
            {
                this.log?.Ok("Econverted, ");

                // meta stays null when the reply lacks the section or the section has no entries,
                // even though ret is rc_Ok; missing values become "".
                if (ini.SectionExists(metadataSectionName))
                {
                    var entryNames = ini.EnumNames(metadataSectionName, null);
                    if (!entryNames.IsNullOrEmpty())
                    {
                        meta = new Dictionary<string, string>();
                        foreach (string name in entryNames)
                        {
                            meta[name] = ini.GetString(metadataSectionName, name, "");
                        }
                    }
                }
            }
            else
            {
                this.log?.Error("failed " + GetErrorCodeString(ret) + "\n" + filepath + "\n");
            }

            this.log?.Log("\n");
            return ret;
        }

        /// Collect attachments to an archive: spool / original / mail archive / inner text
        public virtual ERetcode GetAttachments(string filepath, out List<Entry> outFiles, in List<string> srcPwd)
        {
            outFiles = null;
            if (this.Busy)
                return ERetcode.rc_ProcessBusy;

            IniFile ini = new IniFile();
            ini.SetString("", "__hid_cmd__", NCMD_GET_ATTACHMENTS, nullDefault: 0);
            ini.SetString("", "filepath", filepath, nullDefault: 0);
            ini.SetStringList("", "srcPwd", srcPwd);

            // The estimate2 flag is always sent as true by this method.
            ini.SetBool("", "estimate2", true, nullDefault: 0);

            var ret = SendCommand(ini);

            this.log?.AppendFrom(this.logTPFilepath);
            DeleteFile(this.logTPFilepath);

            if (ret == ERetcode.rc_Ok)
            {
                this.log?.Ok("Econverted, ");

                // continue, read file count
                int files_count = ini.GetInt("Extractor", NCMD_GET_ATTACHMENTS, 0, nullDefault: 0);
                // The reply gives a count under "Extractor" and one section per file named file_0,
                // file_1 and so on; a count of 2 reads file_0 and file_1.
                for (int index = 0; index < files_count; index++)
                {
                    string section = string.Format("file_{0}", index);

                    // Utils.Archive.Entry
                    var outFile = new Entry
                    {
                        path = ini.GetString(section, "relpath", "", nullDefault: 0),
                        archive = filepath,
                        size = (long.TryParse(ini.GetString(section, "bytes", "", nullDefault: 0), out long fl) ? fl : 0)
                    };
                    // An empty or non-numeric "time" or "mail" value makes long.Parse throw, and
                    // the entry keeps its default time; an unparsable "bytes" gives size 0.
                    try
                    {
                        outFile.lastModifiedTime
                            = DateTime.FromBinary(long.Parse(ini.GetString(section, "time", "", nullDefault: 0)));
                    }
                    catch
                    {
                        // def value
                    }
                    try
                    {
                        outFile.mailDeliveryTime
                            = DateTime.FromBinary(long.Parse(ini.GetString(section, "mail", "", nullDefault: 0)));
                    }
                    catch
                    {
                        // def value
                    }

                    if (outFiles == null)
                        outFiles = new List<Entry>();
                    outFiles.Add(outFile);
                }

                // files exists?
                if (outFiles.IsNullOrEmpty())
                {
                    // A reply of rc_Ok with a file count of 0 leaves outFiles null and is turned
                    // into rc_FileListIsEmpty here.
                    ret = ERetcode.rc_FileListIsEmpty;
                    this.log?.Error(GetErrorCodeString(ret) ?? "");
                }
            }
            else
            {
                this.log?.Error("failed " + GetErrorCodeString(ret) + "\n" + filepath + "\n");
            }

            this.log?.Log("\n");
            return ret;
        }

        public virtual ERetcode GetPagesCount(string filepath, string archive, out int pagesCount, bool exactButSlowly, List<string> srcPwd)
        {
            pagesCount = 0;
            if (this.Busy)
                return ERetcode.rc_ProcessBusy;

            IniFile ini = new IniFile();
            ini.SetString("", "__hid_cmd__", NCMD_GET_PAGE_COUNT, nullDefault: 0);
            ini.SetString("", "filepath", filepath, nullDefault: 0);
            // The archive key is sent only when an archive path is given, so a plain file request
            // carries no archive entry.
            if (!archive.IsNullOrEmpty())
            {
                ini.SetString("", "archive", archive, nullDefault: 0);
            }
            ini.SetStringList("", "srcPwd", srcPwd);

            ini.SetBool("", "exactButSlowly", exactButSlowly, nullDefault: 0);

            var ret = SendCommand(ini);

            this.log?.AppendFrom(this.logTPFilepath);
            DeleteFile(this.logTPFilepath);

            if (ret == ERetcode.rc_Ok)
            {
                this.log?.Ok("Econverted, ");

                // continue, read top page file count
                pagesCount = ini.GetInt("Extractor", NCMD_GET_PAGE_COUNT, 0, nullDefault: 0);
            }
            else
            {
                this.log?.Error("failed " + GetErrorCodeString(ret) + "\n" + filepath + "\n");
            }

            this.log?.Log("\n");
            return ret;
        }

        public virtual ERetcode GetColorBWPagesCount(string filepath, string archive, out int pagesCount, out int colorPagesCount, out int bwPagesCount, bool exactButSlowly, List<string> srcPwd)
        {
            pagesCount = 0;
            colorPagesCount = 0;
            bwPagesCount = 0;
            if (this.Busy)
                return ERetcode.rc_ProcessBusy;

            IniFile ini = new IniFile();
            ini.SetString("", "__hid_cmd__", NCMD_GET_PAGE_COUNT2, nullDefault: 0);
            ini.SetString("", "filepath", filepath, nullDefault: 0);
            if (!archive.IsNullOrEmpty())
            {
                ini.SetString("", "archive", archive, nullDefault: 0);
            }
            ini.SetStringList("", "srcPwd", srcPwd);

            ini.SetBool("", "exactButSlowly", exactButSlowly, nullDefault: 0);

            var ret = SendCommand(ini);

            this.log?.AppendFrom(this.logTPFilepath);
            DeleteFile(this.logTPFilepath);

            if (ret == ERetcode.rc_Ok)
            {
                this.log?.Ok("Econverted, ");

                // continue, read COLOR & GRAYSCALE:BW page file count
                colorPagesCount = ini.GetInt("Extractor", "colorpagecount", 0, nullDefault: 0);
                // Colour, black-and-white and total counts come from three keys in "Extractor";
                // each missing key reads as 0.
                bwPagesCount = ini.GetInt("Extractor", "bwpagecount", 0, nullDefault: 0);
                pagesCount = ini.GetInt("Extractor", NCMD_GET_PAGE_COUNT, 0, nullDefault: 0);
            }
            else
            {
                this.log?.Error("failed " + GetErrorCodeString(ret) + "\n" + filepath + "\n");
            }

            this.log?.Log("\n");
            return ret;
        }


        // internal

        private void AddEnabledHelper(HelperId a)
        {
            enabledHelpers.Add(a);
        }

        private ERetcode PrepareToWork()
        {
            ERetcode ret = ERetcode.rc_Ok;
            // Global settings are sent only when the base reports it is not ready, that is before
            // the first command and again whenever ReadyForWork turns false.
            if (!ReadyForWork)
            {
                IniFile ini = new IniFile();
                ini.SetString("setting", "tempFolderPath", TempFolderPath, nullDefault: 0);
                ini.SetString("setting", "logFilepath", logTPFilepath, nullDefault: 0);
                ini.SetEnum("setting", "log_verbosity", log?.VerbosityLevel ?? Logger.Verbosity.Regular, 0);
                ini.SetInt("setting", "pluginMaxMessageSize", pluginMaxMessageSize, nullDefault: 0);
                ini.SetInt("setting", "pluginMaxTransactionSize", pluginMaxTransactionSize, nullDefault: 0);
                ini.SetInt("setting", "pluginDeadTimeMs", pluginDeadTimeMin * 60000, nullDefault: 0);
                ini.SetBool("setting", "noKillSocketOnBadDeal", noKillSocketOnBadDeal, nullDefault: 0);
                ini.SetBool("setting", "noKillerJobOfProcess", noKillerJobOfProcess, nullDefault: 0);
                OnFillGlobalSettings(ini);

                // A cancel is returned at once without OnAbnormalExit; any other failure is
                // reported with ErrorDetails, or the code's text when details are empty.
                if ((ret = Execute(ini.ToString(), out string result)) != ERetcode.rc_Ok)
                {
                    if (ret == ERetcode.rc_Cancel)
                    {
                        return ret;
                    }
                    string reason = ErrorDetails.IsNullOrEmpty()
                        ? GetErrorCodeString(ret) + "\n" : ErrorDetails;
                    this.OnAbnormalExit(reason);
                }
            }

            // call plugin in loading mode?
            if (takeLogFromPlugin)
            {
                // The flag is cleared before sending, so the loading settings go out at most once
                // per OnLoad, and this Execute result becomes the value returned.
                takeLogFromPlugin = false;
                IniFile setting_loading = new IniFile();
                OnFillLoadingSettings(setting_loading);
                ret = Execute(setting_loading.ToString(), out string result);
            }

            return ret;
        }
    }
}
