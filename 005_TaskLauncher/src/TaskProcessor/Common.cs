/*
 * Shared constants and one path helper for the task processor, with no state of its own. It holds
 * a default timeout in milliseconds, a set of integer codes, and two groups of internal strings
 * (the sn_ and en_ groups) used as names. GetPyScriptFolder builds a folder path next to the
 * assembly that contains this class. Being const, every value here is copied into the code that
 * uses it when that code is compiled.
 */
using System;
using System.IO;
using System.Reflection;

namespace TaskProcessor
{
    public static class Common
    {
        /// <summary>
        /// 5 * 60 * 1000 = 300000 milliseconds, which is five minutes; any caller that expects
        /// seconds would get a value a thousand times too large.
        /// </summary>
        public const int defaultTimeout = 5 * 60 * 1000; // ms

        /// <summary>
        /// A public const is copied into any other assembly that references it when that assembly
        /// is compiled, so changing this number only takes effect there after that assembly is
        /// rebuilt.
        /// </summary>
        public const int HOW_ARE_YOU_REPLY = 2018;

        /// <summary>
        /// These four codes take the consecutive values 1124 to 1127 and must stay distinct from
        /// one another, because both sides of an exchange compare against these exact numbers.
        /// </summary>
        public const int WM_NOTIFY_OWNER_IAMREADY    = 1124;
        public const int WM_NOTIFY_OWNER_IAMCLOSING  = 1125;
        public const int WM_HOW_ARE_YOU              = 1126;
        public const int WM_RELEASE_ALL              = 1127;

        /// <summary>
        /// The sn_ strings are internal, so only this assembly can use them; each string's value,
        /// not the constant's name, is what ends up as the key text.
        /// </summary>
        internal const string sn_Query                = "Query";
        internal const string sn_Result               = "Result";

        /// <summary>
        /// Editing one of these string values renames the key for every use site, so anything
        /// already stored under the old text would no longer match.
        /// </summary>
        internal const string sn_General              = "General";
        internal const string sn_Convert              = "Convert";
        internal const string sn_Print                = "Print";
        internal const string sn_Interface            = "Interface";
        internal const string sn_LoadingSettings      = "LoadingSettings";

        /// <summary>
        /// The en_ strings are the entry names; en_Timeout is only a name and holds no time value,
        /// while the number that goes with it is defaultTimeout above.
        /// </summary>
        internal const string en_Verb                 = "Verb";
        internal const string en_OutFolder            = "OutFolder";
        internal const string en_OutFormat            = "OutFormat";
        internal const string en_Retcode              = "Retcode";
        internal const string en_Filepath             = "Filepath";

        /// <summary>
        /// This group is sorted by neither name nor value, so check for an existing constant with
        /// the same text before adding another, because two constants with one value would point to
        /// the same key.
        /// </summary>
        internal const string en_AutoRotate                       = "AutoRotate";
        internal const string en_AdditionalPaperSize              = "AdditionalPaperSize";
        internal const string en_Collate                          = "Collate";
        internal const string en_ColorMode                        = "ColorMode";
        internal const string en_Grayscale                        = "Grayscale";
        internal const string en_CoverPageTemplate                = "CoverPageTemplate";
        internal const string en_Copies                           = "Copies";
        internal const string en_DuplexMode                       = "DuplexMode";
        internal const string en_DeleteSource                     = "DeleteSource";
        internal const string en_ExistingFileActions              = "ExistingFileActions";
        internal const string en_PrintAsImage                     = "PrintAsImage";
        internal const string en_PrintCutMarks                    = "PrintCutMarks";
        internal const string en_PrintAttachments                 = "PrintAttachments";
        internal const string en_SortAttachments                  = "SortAttachments";
        internal const string en_CoversTrayID                     = "CoversTrayID";
        internal const string en_FolderCoverTrayID                = "FolderCoverTrayID";
        internal const string en_RestoreLastSession               = "RestoreLastSession";
        internal const string en_RecurseSubfolders                = "RecurseSubfolders";
        internal const string en_ReportTrayID                     = "ReportTrayID";
        internal const string en_ScaleMode                        = "ScaleMode";
        internal const string en_CoverPageMode                    = "CoverPageMode";
        internal const string en_SourceTrayID                     = "SourceTrayID";
        /// <summary>
        /// Only the entry name lives here; whatever value is stored under it is handled elsewhere.
        /// </summary>
        internal const string en_SrcPwd                           = "SrcPwd";
        internal const string en_SubfolderExcludeMasks            = "SubfolderExcludeMasks";
        internal const string en_PageRange                        = "PageRange";
        internal const string en_PageRangeSelection               = "PageRangeSelection";
        internal const string en_PageOrientation                  = "PageOrientation";
        internal const string en_PaperSizeID                      = "PaperSizeID";
        internal const string en_PrinterName                      = "PrinterName";
        internal const string en_PrinterRawDevmode                = "PrinterRawDevmode";
        internal const string en_PrintCoverPage                   = "PrintCoverPage";
        internal const string en_PrintFolderCoverPage             = "PrintFolderCoverPage";
        internal const string en_PrintReportPage                  = "PrintReportPage";
        internal const string en_FolderCoverPageTemplate          = "FolderCoverPageTemplate";
        internal const string en_PrintExtraEmptyEvenPageInDuplex  = "PrintExtraEmptyEvenPageInDuplex";
        internal const string en_RasterizationResolution          = "RasterizationResolution";
        internal const string en_SinglePrintJob                   = "SinglePrintJob";
        internal const string en_ResolutionID                     = "ResolutionID";
        internal const string en_ReverseOrder                     = "ReverseOrder";
        internal const string en_HorAlign                         = "HorAlign";
        internal const string en_VerAlign                         = "VerAlign";
        internal const string en_HorOffset                        = "HorOffset";
        internal const string en_VerOffset                        = "VerOffset";
        internal const string en_Overprint                        = "Overprint";
        internal const string en_DrawAnnotations                  = "DrawAnnotations";
        internal const string en_VectorizeText                    = "VectorizeText";
        internal const string en_ExtractIncludeMask               = "ExtractIncludeMask";
        internal const string en_ExtractExcludeMask               = "ExtractExcludeMask";
        internal const string en_Timeout                          = "Timeout";
        internal const string en_LeaksLimitMb                     = "LeaksLimitMb";
        internal const string en_RestartAfterJobs                 = "RestartAfterJobs";
        /// <summary>
        /// WorksheetNames and WorksheetName differ only by the trailing s, and each is a separate
        /// key.
        /// </summary>
        internal const string en_WorksheetNames                   = "WorksheetNames";
        internal const string en_WorksheetName                     = "WorksheetName";
        internal const string en_SplitWorksheets                   = "SplitWorksheets";
        internal const string en_RestoreSubfolders                 = "RestoreSubfolders";
        internal const string en_SaveMetadata                      = "SaveMetadata";
        internal const string en_OutFileNameTemplate               = "OutFileNameTemplate";
        internal const string en_DisabledHelpers                   = "DisabledHelpers";
        internal const string en_OutFormats                        = "OutFormats";
        internal const string en_Language                          = "Language";
        internal const string en_CheckForUpdates                   = "CheckForUpdates";
        internal const string en_LogVerbosity                      = "LogVerbosity";
        /// <summary>
        /// The underscore is part of the key text and has to match it exactly.
        /// </summary>
        internal const string en_PagesNumber_ExactButSlowly        = "PagesNumber_ExactButSlowly";

        /// <summary>
        /// The result is not checked for existence, and nothing creates the folder.
        /// </summary>
        public static string GetPyScriptFolder()
        {
            // GetExecutingAssembly returns the assembly that holds this class, and
            // GetDirectoryName removes the file name from its Location. The suffix is joined by
            // plain concatenation with a hard-coded backslash rather than Path.Combine. For
            // example, a Location of X:\tools\tp.dll gives X:\tools\py-scripts.
            return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\py-scripts";
        }
    }
}
