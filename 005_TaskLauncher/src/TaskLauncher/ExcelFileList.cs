using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

using ExcelDataReader;
using Utils;

namespace TaskLauncher
{
    /// <summary>
    /// The app's NCMD_GET_FROM_XLS command (Communicator.ConvertExcelToIniFile): a print list read
    /// from the sheets of an .xls/.xlsx (ExcelDataReader) into the INI that the app's
    /// ConvertIniToPrintList reads: [PrnList] Files and per file [File&lt;n&gt;] Fname, Copies,
    /// Duplex, Orientation, Range, Source, Size, Text.
    /// The headers the app passes are the titles of the sheet's columns (a title may go on past
    /// the header, as a cut or dated title does). In each sheet the first row that holds one of
    /// them is the header row. A header that names a setting ("#copies", "#duplex", "#pages" ...)
    /// makes its column the setting of the files of its row; every other header's column holds
    /// files: each filled cell is one file, with its row's settings.
    /// Plain class (no WPF), so that a test can load it.
    /// </summary>
    public static class ExcelFileList
    {
        /// <summary>The setting each header names (without '#', any case), as its key in [File&lt;n&gt;].</summary>
        static readonly Dictionary<string, string> settingKeys = new Dictionary<string, string>(StringComparer.InvariantCultureIgnoreCase) {
            { "copies", "Copies" }, { "duplex", "Duplex" }, { "orientation", "Orientation" },
            { "range", "Range" }, { "pages", "Range" }, { "source", "Source" }, { "trayname", "Source" },
            { "size", "Size" }, { "papersize", "Size" }, { "text", "Text" }, { "customtext", "Text" },
        };

        /// <summary>The command's query: filepath, outIniFilepath and headers of the unnamed section.</summary>
        public static ERetcode Convert(IniFile query, ref string errorDetails)
        {
            string filepath = query.GetString("", "filepath", "");
            string outIniFilepath = query.GetString("", "outIniFilepath", "");
            List<string> headers = query.GetStringList("", "headers");
            if (filepath.IsNullOrEmpty() || outIniFilepath.IsNullOrEmpty() || headers.IsNullOrEmpty())
                return ERetcode.rc_InvalidParameter;
            if (!File.Exists(filepath))
                return ERetcode.rc_FileNotFound;

            var list = new IniFile();
            int files = 0;
            try {
                using (var stream = File.Open(filepath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                using (var reader = ExcelReaderFactory.CreateReader(stream)) {
                    do {
                        files = ReadSheet(reader, headers, list, files);
                    } while (reader.NextResult());
                }
            }
            catch (Exception e) {
                errorDetails += filepath + ": " + e.Message;
                return ERetcode.rc_FileLoadingFailed;
            }
            if (files == 0) {
                errorDetails += filepath + ": no column titled " + string.Join(" | ", headers) + " lists a file";
                return ERetcode.rc_FileListIsEmpty;
            }
            list.SetInt("PrnList", "Files", files, 0);
            return list.SaveToFile(outIniFilepath) ? ERetcode.rc_Ok : ERetcode.rc_WriteError;
        }

        /// <summary>Adds the files of the sheet at the reader to list after the files already in it.</summary>
        static int ReadSheet(IExcelDataReader reader, List<string> headers, IniFile list, int files)
        {
            Dictionary<int, string> settings = null;    // column -> key of its setting
            List<int> fileColumns = null;
            while (reader.Read()) {
                if (settings == null) {
                    for (int c = 0; c < reader.FieldCount; c++) {
                        string title = CellText(reader, c);
                        string header = headers.FirstOrDefault(h => h.Trim().Length > 0 && title.StartsWith(h.Trim(), StringComparison.InvariantCultureIgnoreCase));
                        if (header == null)
                            continue;
                        if (settings == null) {
                            settings = new Dictionary<int, string>();
                            fileColumns = new List<int>();
                        }
                        if (settingKeys.TryGetValue(header.Trim().TrimStart('#'), out string key))
                            settings[c] = key;
                        else
                            fileColumns.Add(c);
                    }
                    continue;
                }
                foreach (int c in fileColumns) {
                    string fname = CellText(reader, c);
                    if (fname.Length == 0)
                        continue;
                    string section = string.Format("File{0}", ++files);
                    list.SetString(section, "Fname", fname, 0);
                    foreach (var s in settings) {
                        string value = CellText(reader, s.Key);
                        if (value.Length > 0)
                            list.SetString(section, s.Value, value, 0);
                    }
                }
            }
            return files;
        }

        static string CellText(IExcelDataReader reader, int column)
        {
            if (column >= reader.FieldCount)
                return "";
            object v = reader.GetValue(column);
            return v == null ? "" : System.Convert.ToString(v, CultureInfo.InvariantCulture).Trim();
        }
    }
}
