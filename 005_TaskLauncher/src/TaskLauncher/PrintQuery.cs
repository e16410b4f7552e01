using Utils;

using TaskProcessor;

namespace TaskLauncher
{
    /// <summary>
    /// The app's print settings to PrintWrapper's [Query] names, shared by the print command
    /// (the file's [params]) and the file list command (each FILE_&lt;n&gt; section).
    /// Plain class (no WPF), so that a test can load it.
    /// </summary>
    public static class PrintQuery
    {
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
