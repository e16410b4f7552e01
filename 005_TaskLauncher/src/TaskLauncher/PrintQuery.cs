using System.Collections.Generic;

using Utils;
using ITaskProc = CaldaZa.ITaskProc;

using TaskProcessor;
using TaskProcessor.Communicator;

namespace TaskLauncher
{
    /// <summary>
    /// The app's print settings to PrintWrapper's [Query] names: the command's (SetPrintQuery) and
    /// an item's own, shared by the print command (the file's [params]) and the file list command
    /// (each FILE_&lt;n&gt; section).
    /// Plain class (no WPF), so that a test can load it.
    /// </summary>
    public static class PrintQuery
    {
        /// <summary>
        /// The command's tray, the app's print settings (its WorkerCfg, written into the command's
        /// section) and then the file's own settings ([params], from FileEntry_SeparateSettings and
        /// the cover page) go to [Query] under the names PrintWrapper reads. The left and top
        /// offsets are whole numbers with no unit named on either side (WorkerCfg's 左余白値 /
        /// 上余白値, ITaskProc's nHorOffset / nVerOffset), so they go over as they are, as the
        /// watermark's offsets do.
        /// </summary>
        public static void SetPrintQuery(IniFile ini)
        {
            if (ini.EntryExists(Tags.Command, Tags.sourceTray))
                ini.SetInt(Common.sn_Query, Common.en_SourceTrayID, ini.GetInt(Tags.Command, Tags.sourceTray, (int)SourceTrayId.AsInPrinter));
            string[,] names = {
                { Tags.Command, "PrinterName", Common.en_PrinterName }, { Tags.Command, "PrinterDevMoDe", Common.en_PrinterRawDevmode },
                { Tags.Command, "Copies", "Copies" }, { Tags.Command, "Collate", "Collate" }, { Tags.Command, "Duplex", "DuplexMode" },
                { Tags.Command, "PrinterColor", "ColorMode" }, { Tags.Command, "PageRangeSelection", "PageRangeSelection" },
                { Tags.Command, "PageOrientation", "PageOrientation" }, { Tags.Command, "ReversePrintOrderMode", "ReverseOrder" },
                { Tags.Command, "PaperSizeId", "PaperSizeID" }, { Tags.Command, "1頁目の用紙トレイ", Common.en_SourceTrayID },
                { Tags.Command, "PrinterResolution", "ResolutionID" }, { Tags.Command, "ScaleMode", "ScaleMode" },
                { Tags.Command, "PrintAttachments", "PrintAttachments" }, { Tags.Command, "CoverPageMode", "CoverPageMode" },
                { Tags.Command, "左余白値", Common.en_HorOffset }, { Tags.Command, "上余白値", Common.en_VerOffset },
                { "params", "prn_cover_page", "CoverPageTemplate" },
            };
            Set(ini, names);
            SetLayout(ini);
            SetFileSettings(ini, "params");
            // A report or cover page printed with a tray of its own (Printer.PreparePrintRangeSetting_*).
            int tray = ini.GetInt(Tags.Command, Tags.lastUsedPrintRange, (int)SourceTrayId.AsInPrinter);
            if (tray != ini.GetInt(Tags.Command, Tags.sourceTray, (int)SourceTrayId.AsInPrinter))
                ini.SetInt(Common.sn_Query, Common.en_SourceTrayID, tray);
            // The helper chosen for a file type (ft.<type>) and the text watermark.
            foreach (string name in ini.EnumNames(Tags.Command, "ft.") ?? new List<string>())
                if (name.Length > 3)
                    ini.SetString(Common.sn_Query, "SetHelper_" + name.Substring(3), ini.GetString(Tags.Command, name, ""));
            if (ini.SectionExists("TextWatermark")) {
                IniFile wm = ini.Clone("TextWatermark");
                wm.RenameSection("TextWatermark", "PrintTextWatermark");
                ini.Add(wm, true);
            }
        }

        /// <summary>
        /// The app's auto-rotation (AutoRotation None, Clockwise, Counterclockwise) becomes the
        /// reader's EAutoRotation: None stays None, either turn fits the page (FitPageDimensions);
        /// its positions (Position -1, 0, 1: left/top, centre, right/bottom) become EHAlign / EVAlign
        /// (0, 1, 2), as the watermark's do (Tp_PrintTextWatermark.To_CPrintTextWatermark).
        /// </summary>
        static void SetLayout(IniFile ini)
        {
            if (ini.EntryExists(Tags.Command, "AutoRotation"))
                ini.SetInt(Common.sn_Query, Common.en_AutoRotate, (int)(ini.GetInt(Tags.Command, "AutoRotation", 0) == (int)AutoRotation.None ? ITaskProc.EAutoRotation.None : ITaskProc.EAutoRotation.FitPageDimensions));
            if (ini.EntryExists(Tags.Command, "水平位置"))
                ini.SetInt(Common.sn_Query, Common.en_HorAlign, ini.GetInt(Tags.Command, "水平位置", 0) + 1);
            if (ini.EntryExists(Tags.Command, "垂直位置"))
                ini.SetInt(Common.sn_Query, Common.en_VerAlign, ini.GetInt(Tags.Command, "垂直位置", 0) + 1);
        }

        /// <summary>
        /// An item's own settings, under the names FileEntry_SeparateSettings writes (into [params]
        /// for a print, into the FILE_&lt;n&gt; section for a single print job), go to [Query].
        /// </summary>
        public static void SetFileSettings(IniFile ini, string section)
        {
            string[,] names = {
                { section, "Copies", "Copies" }, { section, "DuplexMode", "DuplexMode" }, { section, "PageOrientation", "PageOrientation" },
                { section, "PageRange", Common.en_PageRange }, { section, "InputBinNumber", Common.en_SourceTrayID },
                { section, "PageSizeID", "PaperSizeID" }, { section, "ColorMode", "ColorMode" }, { section, "CustomText", "CustomText" },
            };
            Set(ini, names);
        }

        /// <summary>
        /// Each entry given as { section, name, [Query] name } that holds a value goes to [Query] under
        /// the last name. A page range equal to the app's "all pages" value (a hidden string, compared
        /// through the same holder) becomes "all".
        /// </summary>
        public static void Set(IniFile ini, string[,] names)
        {
            for (int i = 0; i < names.GetLength(0); i++) {
                byte[] blob = ini.GetBlob(names[i, 0], names[i, 1]);
                object value = ini.GetValue(names[i, 0], names[i, 1]);
                if (blob != null)
                    ini.SetBlob(Common.sn_Query, names[i, 2], blob);
                else if (value != null && !"".Equals(value))
                    ini.SetValue(Common.sn_Query, names[i, 2], value);
            }
            if (ini.GetString(Common.sn_Query, Common.en_PageRange, "") == TaskProcSettings.Res("FileFilter_RangeAll"))
                ini.SetString(Common.sn_Query, Common.en_PageRange, "all");
        }
    }
}
