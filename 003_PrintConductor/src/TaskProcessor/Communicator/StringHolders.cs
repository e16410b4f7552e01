// The string holders of the task-process protocol (__Res, StringDecryptor, Tags, ErrMsgs). Nothing
// is decoded: each holder returns a stable token made from the key or number it is asked for, so
// that the writer and the reader of one key agree.
using System.Globalization;

namespace TaskProcessor.Communicator
{
	/// <summary>Resource strings of TaskInvoker: the token is the resource name itself.</summary>
	internal static class __Res
	{
		internal static string GetString(string name)
		{
			return name;
		}
	}

	/// <summary>
	/// Strings of the save-settings classes, asked for by number: the token is the number after an
	/// "s".
	/// </summary>
	internal static class StringDecryptor
	{
		/// <summary>Nothing to prepare: the tokens need no table.</summary>
		internal static void Initialize()
		{
		}

		internal static string Get(int id)
		{
			return "s" + id.ToString(CultureInfo.InvariantCulture);
		}
	}

	/// <summary>Section and key names of the print commands: each token is the member's name.</summary>
	internal static class Tags
	{
		internal const string ADDITIONAL_SETTINGS = "ADDITIONAL_SETTINGS";
		internal const string AllPagesX = "AllPagesX";
		internal const string All_Possible_Apps_Type = "All_Possible_Apps_Type";
		internal const string Command = "Command";
		internal const string Command_Using_in_PrintFile = "Command_Using_in_PrintFile";
		internal const string File_Array = "File_Array";
		internal const string GLOBAL_SETTINGS = "GLOBAL_SETTINGS";
		internal const string OutputSettings = "OutputSettings";
		internal const string PRINT_CMD = "PRINT_CMD";
		internal const string PRINT_FILE_HELPERS_CMD = "PRINT_FILE_HELPERS_CMD";
		internal const string PRINT_FLIST_CMD = "PRINT_FLIST_CMD";
		internal const string PageRangeX = "PageRangeX";
		internal const string Result = "Result";
		internal const string addCoverPage = "addCoverPage";
		internal const string archpath = "archpath";
		internal const string cad_SHXFontFolders = "cad_SHXFontFolders";
		internal const string cad_tryUseSHXFonts = "cad_tryUseSHXFonts";
		internal const string coverPageTemplate = "coverPageTemplate";
		internal const string defaultCoverPageTemplate = "defaultCoverPageTemplate";
		internal const string defaultFolderCoverPageTemplate = "defaultFolderCoverPageTemplate";
		internal const string fileName = "fileName";
		internal const string filePwd = "filePwd";
		internal const string filecolor = "filecolor";
		internal const string filepath = "filepath";
		internal const string files = "files";
		internal const string filetype = "filetype";
		internal const string folderCoverPageTemplate = "folderCoverPageTemplate";
		internal const string killProcess_cmdLinePart = "killProcess_cmdLinePart";
		internal const string killProcess_name = "killProcess_name";
		internal const string killProcess_timeout = "killProcess_timeout";
		internal const string lastUsedPrintRange = "lastUsedPrintRange";
		internal const string nameForOutput = "nameForOutput";
		internal const string pageRange = "pageRange";
		internal const string persons = "persons";
		internal const string printCoverPage = "printCoverPage";
		internal const string printFolderCoverPage = "printFolderCoverPage";
		internal const string printReportPage = "printReportPage";
		internal const string printedFilepath = "printedFilepath";
		internal const string printedFiles = "printedFiles";
		internal const string rasterizationResolution = "rasterizationResolution";
		internal const string rememberPrinterNameAndSettings = "rememberPrinterNameAndSettings";
		internal const string sourceTray = "sourceTray";
	}

	/// <summary>Log texts of Printer: each token is the member's name.</summary>
	internal static class ErrMsgs
	{
		internal const string MSG_OK = "MSG_OK";
		internal const string MSG_ERROR = "MSG_ERROR";
		internal const string MSG_DOT = "MSG_DOT";
		internal const string MSG_CONFIG_READ_ERROR = "MSG_CONFIG_READ_ERROR";
		internal const string MSG_CONFIG_FALLBACK_TO_UNKNOWN = "MSG_CONFIG_FALLBACK_TO_UNKNOWN";
	}
}
