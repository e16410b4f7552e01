using System.Runtime.CompilerServices;

// The string holders that the controls call. Their texts are hidden resources; each member
// returns a stable token, its own name, so that writer and reader of the same key agree.
// Constants holds the plain line-break characters.

namespace Utils.Controls
{
    internal static class Constants
    {
        public const string CR = "\r"; // plain constant: the line break DelimitedTextConverter and FolderStringListComboBox write, split again at '\n'
        public const string LF = "\n"; // plain constant, as CR
    }

    /// <summary>
    /// Macro names inserted into watermark texts, and the marker written around each.
    /// </summary>
    internal class Macros
    {
        public static string Escape => Token();
        public static string CURRENT_DATE => Token();
        public static string CURRENT_TIME => Token();
        public static string INPUT_FILE_PATH => Token();
        public static string INPUT_FILE_NAME => Token();
        public static string INPUT_FILE_NAME_WITHOUT_EXT => Token();
        public static string INPUT_FILE_EXT => Token();
        public static string INPUT_FILE_DATE_CREATED => Token();
        public static string INPUT_FILE_DATE_MODIFIED => Token();
        public static string INPUT_FILE_DATE_ACCESSED => Token();
        public static string PAGE_INDEX => Token();
        public static string PAGE_COUNT => Token();
        public static string PAGE_COUNT_PHYSICAL => Token();
        public static string PAGE_FORMAT => Token();

        private static string Token([CallerMemberName] string name = null) => name;
    }

    /// <summary>
    /// Menu captions of the watermark macros: the token of a caption is its macro's name, as in Macros.
    /// </summary>
    internal class WatermarkPickerComboBoxResources : Macros
    {
    }

    /// <summary>
    /// Resource keys of PropertyItemList's formats and markers; Tr.t gives the text of a key.
    /// </summary>
    internal static class Resource
    {
        public static string SEPARATOR => Token();
        public static string DECIMAL_NUM_81 => Token();
        public static string MESSAGE_RESOURCE_MANAGER => Token();
        public static string MESSAGE_RESOURCE_MANAGER1 => Token();
        public static string CHAR_124 => Token();

        private static string Token([CallerMemberName] string name = null) => name;
    }

    internal static class Tr
    {
        public static string t(string key) => key;
    }
}

namespace Utils.Extensions
{
    /// <summary>
    /// Names of PropertyGridComboBox's properties, template part and resources.
    /// </summary>
    internal static class Props
    {
        public static string ItemList => Token();
        public static string Result => Token();
        public static string MakeTitle => Token();
        public static string Pg_pg => Token();
        public static string ComboBox_Static_Border => Token();
        public static string ComboBox_Static_Background => Token();
        public static string ComboBox_Static_Glyph => Token();

        private static string Token([CallerMemberName] string name = null) => name;
    }
}

namespace Utils.Helpers
{
    /// <summary>
    /// Captions of RecurseSubfoldersConverter.
    /// </summary>
    internal static class Consts
    {
        internal static class Str
        {
            internal static class Label
            {
                public static string All => Token();
                public static string CurrentFolder => Token();
                public static string Except => Token();
                public static string SubfolderDelimeter => Token();

                private static string Token([CallerMemberName] string name = null) => name;
            }

            internal static class Shell
            {
                public static string DQuotes => Token();

                private static string Token([CallerMemberName] string name = null) => name;
            }
        }
    }
}
