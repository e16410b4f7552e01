/*
 * Writes a leveled, colour-attributed text log to a file on top of BaseLogger's file handling.
 * Open builds the target path with compute_and_check_logFilename from the Location setting,
 * settles a clash with an existing file according to DupFilenameMode, then hands the name to
 * base.Open; Close closes the file, may delete it, and prunes older logs in the same folder. The
 * level methods filter by VerbosityLevel and pass a TextAttrib to Print, and RawPrint watches the
 * file size, rolling over to a fresh file with a new header once SizeLimit is reached. GetPos and
 * GetPart let a caller bookmark byte offsets and later extract the text between two of them.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;

namespace Utils
{
    public class Logger : BaseLogger
    {
        #region Attributes

        /// <summary>
        /// Levels run from least to most output, and the level methods test them with &gt;, so the
        /// declaration order decides which messages pass.
        /// </summary>
        public enum Verbosity
        {
            /// <summary>
            /// silent mode: don’t display messages from the log
            /// </summary>
            Silent,
            /// <summary>
            /// laconic mode: show only the most important messages
            /// </summary>
            Laconic,
            /// <summary>
            /// regular mode: show all messages except debugging
            /// </summary>
            Regular,
            /// <summary>
            /// show all messages including diagnostics
            /// </summary>
            Verbose
        }

        Verbosity verbosityLevel = Verbosity.Verbose;
        public Verbosity VerbosityLevel { get { return verbosityLevel; } set { verbosityLevel = value; } }

        /// <summary>
        /// Read by compute_and_check_logFilename to choose the base folder; only the two custom
        /// values make use of the path passed to Open.
        /// </summary>
        public enum Location
        {
            appFolder,              // Папка расположения запускаемого файла (приложения)
            tempFolder,             // Windows Temp folder (с учетом локализации)
            commonDocuments,        // All Users\Documents\ folder (с учетом локализации)
            commonAppData,          // All Users\AppData\ folder (с учетом локализации)
            customFolderLocation,   // Пользовательская папка (путь указывается в поле Directory)
            customFileLocation      // Explicit path to a log-file (указывается в поле Path)
        }

        Location loc = Location.tempFolder;
        public Location Loc { get { return loc; } set { loc = value; } }

        /// <summary>
        /// Consulted by Open only when the computed log file already exists.
        /// </summary>
        public enum DuplicateFilenameMode
        {
            OverwriteExistingLog,   // удаление текущего файла
            AppendToExistingLog,    // появление его в конце
            MakeNewLogUnique,       // создание нового файла с уникальным именем
            RenameExistingLog       // переименовать имеющийся файл
        };

        DuplicateFilenameMode dupFilenameMode = DuplicateFilenameMode.MakeNewLogUnique;
        public DuplicateFilenameMode DupFilenameMode { get { return dupFilenameMode; } set { dupFilenameMode = value; } }

        /// <summary>
        /// Printed in the header and, when Subfolders is empty, used as the subfolder name under
        /// the base folder.
        /// </summary>
        string appName;
        public string AppName { get { return appName; } set { appName = value; } }

        string appComment;
        public string AppComment { get { return appComment; } set { appComment = value; } }

        /// <summary>
        /// Appended to the base folder exactly as given, so it needs its own trailing separator;
        /// when empty it is set to AppName followed by '/'.
        /// </summary>
        string subfolders;
        public string Subfolders { get { return subfolders; } set { subfolders = value; } }

        /// <summary>
        /// When empty, a date-stamped name is generated and stored back here, so later calls to
        /// Open reuse that same name until it is cleared again, as RawPrint does.
        /// </summary>
        string filename;
        public string Filename { get { return filename; } set { filename = value; } }

        /// <summary>
        /// The prefix and the extension both build the default file name and select which files
        /// Close prunes, so changing either hides older logs from pruning.
        /// </summary>
        string defaultFilenamePrefix = SR.DefaultLogFilenamePrefix;
        public string DefaultFilenamePrefix { get { return defaultFilenamePrefix; } set { defaultFilenamePrefix = value; } }


        string defaultExt = SR.DefaultLogExtension;
        public string DefaultExt { get { return defaultExt; } set { defaultExt = value; } }

        bool removeAtExit = false;
        public bool RemoveAtExit { get { return removeAtExit; } set { removeAtExit = value; } }

        /// <summary>
        /// Close skips pruning when this is zero or less, or when Loc is customFileLocation.
        /// </summary>
        int historyDepth = 8;
        /// <summary>
        /// Сколько файлов-логов сохранять в папке.
        /// Устанавливает максимальное количество сохраняемых файлов (не учитывается, если файл только один).
        /// </summary>
        public int HistoryDepth { get { return historyDepth; } set { historyDepth = value; } }

        /// <summary>
        /// With the default of long.MaxValue the size check in RawPrint cannot trip in practice.
        /// </summary>
        long sizeLimit = long.MaxValue;
        public long SizeLimit { get { return sizeLimit; } set { sizeLimit = value; } }

        int verMajor = 1;
        public int VerMajor { get { return verMajor; } set { verMajor = value; } }

        int verMinor;
        public int VerMinor { get { return verMinor; } set { verMinor = value; } }

        /// <summary>
        /// Each attribute is registered by the constructor in sdict under its own id.
        /// </summary>
        public static readonly TextAttrib dtsAttr = new TextAttrib(SR.DtsAttrId, 0x2020FFu, 0xFFFFFFu, true, false, false, false);
        public static readonly TextAttrib infAttr = new TextAttrib(SR.InfAttrId, 0x000000u, 0xDDDDDDu, true, false, false, false);
        public static readonly TextAttrib okeAttr = new TextAttrib(SR.OkeAttrId, 0xFFFFFFu, 0x2E8B57u, true, false, false, false);
        public static readonly TextAttrib errAttr = new TextAttrib(SR.ErrAttrId, 0xFFFFFFu, 0xFF0000u, true, false, false, false);
        public static readonly TextAttrib ftlAttr = new TextAttrib(SR.FtlAttrId, 0xFFFFFFu, 0xFF0000u, true, true, false, false);
        public static readonly TextAttrib wrnAttr = new TextAttrib(SR.WrnAttrId, 0x000000u, 0xFFFF00u, true, false, false, false);
        public static readonly TextAttrib dbgAttr = new TextAttrib(SR.DbgAttrId, 0xFFFFFFu, 0x000000u, true, false, false, false);
        public static readonly TextAttrib externLogOk_Attr = new TextAttrib(SR.ExternLogOkAttrId, 0x000000u, 0xEEFFEEu, true, false, false, false);
        public static readonly TextAttrib externLogError_Attr = new TextAttrib(SR.ExternLogErrorAttrId, 0x000000u, 0xFFEEEEu, true, false, false, false);

        #endregion // Attributes

        /// <summary>
        /// Guards PrintHeader and PrintFooter so that nothing is written while the file is closed
        /// or the level is Silent.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        bool IsActive()
        {
            return IsOpened() && VerbosityLevel != Verbosity.Silent;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Logger()
        {
            sdict[dtsAttr.id] = dtsAttr;
            sdict[infAttr.id] = infAttr;
            sdict[okeAttr.id] = okeAttr;
            sdict[errAttr.id] = errAttr;
            sdict[ftlAttr.id] = ftlAttr;
            sdict[wrnAttr.id] = wrnAttr;
            sdict[dbgAttr.id] = dbgAttr;
            sdict[externLogOk_Attr.id] = externLogOk_Attr;
            sdict[externLogError_Attr.id] = externLogError_Attr;
        }

        /// <summary>
        /// Prints with no attribute and only at Regular or Verbose; Info, Ok and Warning use the
        /// same test.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual void Log(string text)
        {
            if (VerbosityLevel > Verbosity.Laconic)
                Print(null, text);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual void Info(string text)
        {
            if (VerbosityLevel > Verbosity.Laconic)
                Print(infAttr, text);
        }

        /// <summary>
        /// Passes only at Verbose.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual void Details(string text)
        {
            if (VerbosityLevel > Verbosity.Regular)
                Print(dtsAttr, text);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual void Ok(string text)
        {
            if (VerbosityLevel > Verbosity.Laconic)
                Print(okeAttr, text);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual void Warning(string text)
        {
            if (VerbosityLevel > Verbosity.Laconic)
                Print(wrnAttr, text);
        }

        /// <summary>
        /// Error, Fatal and Debug call Print without checking VerbosityLevel here.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual void Error(string text)
        {
            Print(errAttr, text);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual void Fatal(string text)
        {
            Print(ftlAttr, text);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual void Debug(string text)
        {
            Print(dbgAttr, text);
        }

        /// <summary>
        /// Kept so that RawPrint can reopen a rolled-over log with the same argument Open was
        /// given.
        /// </summary>
        string openPath;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override bool Open(string path)
        {
            string fname = path;
            openPath = path;

            // Closing first ends any log still open, including its deletion and pruning, before a
            // new one is started.
            Close();

            try
            {
                // Any failure while building the path, such as the ArgumentOutOfRangeException for
                // an unknown Loc, makes Open return false without opening anything.
                compute_and_check_logFilename(ref fname);
            }
            catch
            {
                return false;
            }

            if (File.Exists(fname))
            {
                switch (DupFilenameMode)
                {
                    // Nothing is done here; the existing file is handed to base.Open as it is,
                    // which writes on at its end.
                    case DuplicateFilenameMode.OverwriteExistingLog:
                    case DuplicateFilenameMode.AppendToExistingLog:
                        break;
                    // The existing file is moved to a unique name, so the new log can then be
                    // created under the original name.
                    case DuplicateFilenameMode.RenameExistingLog:
                        string uniqFName = Func.MakeFilenameUnique(fname);
                        Func.RenameFile(fname, uniqFName);
                        break;
                    // MakeNewLogUnique gets a new unique name.
                    default:
                        fname = Func.MakeFilenameUnique(fname);
                        break;
                }
            }

            return base.Open(fname);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void Close()
        {
            if (IsOpened())
            {
                // The path is read before base.Close so it is at hand for deletion and for pruning
                // afterwards.
                string path = this.Path;
                base.Close();

                // Errors while deleting are ignored, so Close still goes on to prune the folder.
                if (RemoveAtExit)
                    try { File.Delete(path); }
                    catch { }

                // Pruning is skipped for customFileLocation, since that folder is chosen by the
                // caller rather than by the logger.
                if (HistoryDepth > 0 && this.Loc != Location.customFileLocation)
                    Func.FilesGarbageCollector(
                        folder: System.IO.Path.GetDirectoryName(path),
                        namePrefix: DefaultFilenamePrefix,
                        extension: DefaultExt,
                        numkeep: HistoryDepth
                    );
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void PrintHeader()
        {
            if (IsActive() == false)
                return;

            base.PrintHeader();

            // This is the bitness of the operating system; the IntPtr.Size test below gives that
            // of the process itself.
            var sbit = Environment.Is64BitOperatingSystem ? SR.x64 : SR.x86;

            var memStatus = new NativeMethods.MEMORYSTATUSEX();
            NativeMethods.GlobalMemoryStatusEx(memStatus);

            TimeSpan ts = Win32.GetUpTime();

            // Memory figures from MEMORYSTATUSEX are byte counts divided by 1024, giving
            // kilobytes. Uptime is shown as whole hours plus the minutes remainder, so 26 h 5 min
            // appears as 26 and 5. Because the block goes through Log, it appears only at Regular
            // or Verbose, even though IsActive has already passed.
            Log(SR.LogHeaderTitle +
                this.AppName + SR.LogHeaderLifetime +
                string.Format(SR.LogHeaderVersion, VerMajor, VerMinor, AppComment) +
                string.Format(SR.LogHeaderIsoStartup,
                    Win32.IsRunAsAdmin(),
                    IntPtr.Size == 8 ? SR.x64 : SR.x86,
                    System.Diagnostics.Process.GetCurrentProcess().StartTime.ToString(SR.IsoDtFormat, CultureInfo.InvariantCulture),
                    DateTime.Now.ToString(SR.LogHeaderRunIsoTimeFormat, CultureInfo.InvariantCulture),
                    VerbosityLevel
                ) +
                SR.LogHeaderOSinfo + OSVersionInfo.Name + " " + sbit + "\n" +
                SR.LogHeaderRunningOnHost + Environment.MachineName + ".\n" +
                string.Format(SR.LogHeaderUsername, Environment.UserName, Win32.IsUserInAdminGroup()) +
                string.Format(SR.LogHeaderRAM,
                    memStatus.ullTotalPhys / 1024,
                    memStatus.ullAvailPhys / 1024
                ) +
                string.Format(SR.LogHeaderVirtualMemory,
                    memStatus.ullTotalVirtual / 1024,
                    memStatus.ullAvailVirtual / 1024
                ) +
                string.Format(SR.LogHeaderWindowsUptime,
                    (int)ts.TotalHours, ts.Minutes
                )
            );
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override void PrintFooter()
        {
            if (IsActive() == false)
                return;

            // Sent through Log, so at Laconic this line is dropped while base.PrintFooter still
            // runs.
            Log("=== Пользователь покинул сессию.");

            base.PrintFooter();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool GetPos(ref long pos, ref long logfile_ftime)
        {
            // When the log is closed, both ref arguments are left unchanged.
            if (!IsOpened())
                return false;

            // Zeroed first, so a failure below leaves both at 0 and returns false.
            pos = logfile_ftime = 0;
            try
            {
                pos = file.Position;
                // The creation time acts as an identity stamp for the file, which GetPart compares
                // to detect a rollover or replacement.
                logfile_ftime = File.GetCreationTime(Path).ToFileTime();
                return true;
            }
            catch { }

            return false;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public ERetcode GetPart(long pos0, long pos1, long ftime, string targetFilepath)
        {
            // Extracts the bytes between two positions from GetPos into targetFilepath, wrapped in
            // <DATA> tags, overwriting that file.
            StreamWriter writer = null;
            try
            {
                var fsr = file;     // fs for read

                writer = new StreamWriter(path: targetFilepath, append: false, encoding: Encoding.UTF8);
                writer.Write("\n<DATA>\n");

                var fctime = File.GetCreationTime(Path).ToFileTime();
                // A different creation time means the log was replaced since the bookmark was
                // taken, so only a note is written instead of the bytes.
                if (ftime != fctime)
                {
                    writer.Write("(log file was changed)\n");
                }
                else
                {
                    // The shared stream's position is saved and later restored so that logging
                    // continues at the same place after the read.
                    byte[] buf = new byte[1024];

                    // save file position
                    long prevPos = fsr.Position;

                    fsr.Position = pos0;
                    // The byte range is read in chunks of up to 1024 bytes; for pos0=100 and
                    // pos1=2148, cnt is 2048 and two full reads are made. The loop ends when the
                    // requested count reaches zero, because a Read of zero bytes returns 0, or
                    // when the end of the file is reached.
                    int cnt = (int)(pos1 - pos0);
                    while (true)
                    {
                        var mcnt = Math.Min(cnt, buf.Length);
                        var count = fsr.Read(buf, 0, mcnt);
                        if (count == 0)
                            break;
                        cnt -= mcnt;
                        // Each chunk is decoded from UTF-8 separately before it is written.
                        writer.Write(Encoding.UTF8.GetString(buf, 0, count));
                    }

                    // restore file position
                    fsr.Position = prevPos;
                }

                writer.Write("</DATA>\n\n");
                return ERetcode.rc_Ok;
            }
            catch
            {
                // Any I/O error, including a missing target folder, is reported as rc_FileIOError;
                // the writer is still closed by the finally block.
                return ERetcode.rc_FileIOError;
            }
            finally
            {
                if (writer != null)
                    writer.Close();
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        void compute_and_check_logFilename(ref string filepath)
        {
            // The four folder locations discard the incoming path and use a system or application
            // folder, customFolderLocation treats the path as a folder, and customFileLocation
            // treats it as the complete file path.
            switch (this.Loc)
            {
                case Location.appFolder:
                    filepath = System.IO.Path.GetDirectoryName(
                        Assembly.GetExecutingAssembly().Location
                    );
                    break;
                case Location.tempFolder:
                    filepath = System.IO.Path.GetTempPath();
                    break;
                case Location.commonDocuments:
                    filepath = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments);
                    break;
                case Location.commonAppData:
                    filepath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                    break;
                case Location.customFolderLocation:
                    Func.CreateFolder(filepath);
                    break;
                case Location.customFileLocation:
                    Func.CreateFolder(System.IO.Path.GetDirectoryName(filepath));
                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }

            // For every Loc except customFileLocation, the result is built as folder + Subfolders
            // + Filename; for example tempFolder with AppName "App" and an empty Filename gives
            // the temp path, then "App/", then prefix, date, separator and extension.
            if (Loc != Location.customFileLocation)
            {
                //normalize log directory
                filepath = Func.AppendTrailingSlash(filepath);

                if (string.IsNullOrEmpty(this.Subfolders))
                    Subfolders = AppName + "/";

                filepath += Subfolders;

                // The subfolder is created before the name is appended, so base.Open finds the
                // directory in place.
                Func.CreateFolder(filepath);

                //normalize log path
                filepath = Func.AppendTrailingSlash(filepath);

                if (string.IsNullOrEmpty(Filename))
                {
                    // The date is formatted with the invariant culture, so names keep a fixed form
                    // on any system locale.
                    var isoDate = DateTime.Now.ToString(SR.NameDtFormat, CultureInfo.InvariantCulture);
                    Filename = DefaultFilenamePrefix + isoDate + SR.DefaultLogSep + DefaultExt;
                }

                filepath += Filename;

            } // if Loc is not customFileLocation
        }

        #region Override Print/Flush

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected override void RawPrint(byte[] rawtext)
        {
            base.RawPrint(rawtext);

            // Проверка на слишком большой файл.
            if (file.Length >= SizeLimit)
            {
                string serr = string.Format(SR.LogOverflow, file.Length, SizeLimit);

                // The limit is raised temporarily so that the warning and footer written just
                // below do not meet the size check again and recurse; it is restored right after.
                SizeLimit += Int32.MaxValue;

                Warning(serr);
                PrintFooter();

                SizeLimit -= Int32.MaxValue;

                // The file is closed and a new one opened with an empty Filename, so
                // compute_and_check_logFilename builds a fresh date-stamped name. The path last
                // passed to Open is passed again, so the custom locations keep their folder or file.
                Close();
                {
                    // Clearing Filename forces a new date-stamped name. Under MakeNewLogUnique a
                    // clash with the old name gets a unique variant, while under
                    // AppendToExistingLog writing could resume in the same file.
                    Filename = "";
                    Open(openPath);
                }
                // The new file starts with its own header, just as a fresh Open would.
                PrintHeader();
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool CopyTo(string filepath)
        {
            if (!IsOpened())
                return false;

            // The current position is saved and restored in finally, so the copy does not disturb
            // the logger's writes, whether it succeeds or fails.
            long pos = file.Position;

            try
            {
                // FileMode.CreateNew fails if the target already exists, and CopyTo then returns
                // false rather than overwriting it.
                using (FileStream dstFile = new FileStream(filepath, FileMode.CreateNew, FileAccess.Write))
                {
                    file.Position = 0;
                    file.CopyTo(dstFile);
                }
                return true;
            }
            catch { return false; }
            finally
            {
                file.Position = pos;
            }
        } // CopyTo

        #endregion // Override Print/Flush
    };
}
