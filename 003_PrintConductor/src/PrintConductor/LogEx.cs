using System;
using System.Globalization;
using System.IO;
using Utils;

namespace PrintConductor
{
    /// <summary>
    /// The app's HTML log (MainWindow.log, the view-log window, the error report, the install log):
    /// a Utils.Logger kept in the temp folder under the app's name, with the marks the print loop
    /// writes per run and per item. Each item's log slice lies between the positions taken with
    /// GetPos around its print, which MainWindow later cuts out with GetPart.
    /// </summary>
    public class LogEx : Logger
    {
        public LogEx()
        {
            AppName                 = PrintCommon.Constants.AppName;
            VerMajor                = 7;
            VerMinor                = 0;
            Loc                     = Location.tempFolder;
            DupFilenameMode         = DuplicateFilenameMode.MakeNewLogUnique;
        }

        /// <summary>
        /// The "UniqueLog" setting: when the log file is already in use, a new file with a unique
        /// name is made; otherwise the session appends to it.
        /// </summary>
        public bool UniqueContent
        {
            get { return DupFilenameMode == DuplicateFilenameMode.MakeNewLogUnique; }
            set { DupFilenameMode = value ? DuplicateFilenameMode.MakeNewLogUnique : DuplicateFilenameMode.AppendToExistingLog; }
        }

        /// <summary>
        /// Opens the session log (a new file each session) and writes its header. A log that is
        /// already open stays as it is.
        /// </summary>
        public bool Setup()
        {
            if (IsOpened())
                return true;

            if (!Open(""))
                return false;

            PrintHeader();
            return true;
        }

        /// <summary>
        /// The installer's log: the same folder, under its own file name prefix.
        /// </summary>
        public bool InstallationLogSetup()
        {
            DefaultFilenamePrefix   = "Install_";
            Filename                = null;
            return Setup();
        }

        /// <summary>
        /// Writes the footer and closes the file; Filename is cleared so the next Setup starts a
        /// new file, as ViewLog's "Clear log" expects.
        /// </summary>
        public void Cleanup()
        {
            PrintFooter();
            Close();
            Filename                = null;
        }

        /// <summary>
        /// Marks the start of a print run.
        /// </summary>
        public void BeginExtendedRecord()
        {
            SetFontWeightStartTag("bold");
            Log("=== " + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
            SetFontWeightEndTag();
        }

        /// <summary>
        /// Marks the start of one item's print.
        /// </summary>
        public void PrintStart(FileEntry fe)
        {
            Info(string.IsNullOrEmpty(fe.Archive) ? fe.Fullpath : fe.Archive + " > " + fe.Fullpath);
        }
    }
}
