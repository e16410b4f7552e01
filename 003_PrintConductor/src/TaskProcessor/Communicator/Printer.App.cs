using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Utils.Controls;
using Utils.Localization;
using Utils;

namespace TaskProcessor.Communicator
{
	// The members of Printer that the app calls and no other file held.
	partial class Printer
	{
		/// <summary>The language of the user interface, sent to the task process with the global settings.</summary>
		string language = "";

		/// <summary>
		/// Takes the language the app's user interface now runs in (T.SetLanguage sets the UI
		/// culture), so that the task process gets it with the global settings.
		/// </summary>
		public void SetLanguage()
		{
			language = CultureInfo.CurrentUICulture.Name;
		}

		/// <summary>
		/// For each extension that a helper application the task process reported opens, the other
		/// extensions that helper opens and that the file table knows no type for: they are printed
		/// through that helper, so the open-file filter offers them beside it.
		/// </summary>
		internal Dictionary<string, List<string>> Dlls_FilesInfo
		{
			get
			{
				var dlls_FilesInfo = new Dictionary<string, List<string>>();
				foreach (AppId appId in AllPossibleApps ?? new List<AppId>())
				{
					List<string> exts = appInfo.GetAppInfo(appId)?.exts?.Split(';').Where(e => e.Length > 0).ToList();
					if (exts == null)
						continue;
					List<string> helperOnly = exts.Where(e => fileInfo.GetFileType(e, out FileType _) != ERetcode.rc_Ok).ToList();
					foreach (string ext in exts.Except(helperOnly))
						foreach (string other in helperOnly)
						{
							if (!dlls_FilesInfo.ContainsKey(ext))
								dlls_FilesInfo[ext] = new List<string>();
							if (!dlls_FilesInfo[ext].Contains(other))
								dlls_FilesInfo[ext].Add(other);
						}
				}
				return dlls_FilesInfo;
			}
		}

		/// <summary>
		/// The settings editor's rows for the engine: the task and convert settings, then the
		/// communicator's.
		/// </summary>
		internal void CreateUIFromIni(PropertyItemList list, in IniFile from)
		{
			FillPropertyItems(list, in from);
			FillPluginParameters_ManualInput(list, in from);
		}

		/// <summary>The applications the task process can run tasks with, by name.</summary>
		internal List<string> GetAppTaskNames()
		{
			return AllPossibleApps?.Select(appId => appId.ToString()).ToList();
		}
	

		/// <summary>
		/// Names in the progress data that the task process sends while it works (OnCallback): the
		/// task launcher writes [Callback] Progress, Position (page, page count) and State (the
		/// running procedure).
		/// </summary>
		protected static class mPFS
		{
			public const string HDRSectionCallback = "Callback";
			public const string HDRKeyCLBVALUE_Progress = "Progress";
			public const string HDRKeyCLBVALUE_Position = "Position";
			public const string HDRKeyCLBVALUE_State = "State";
			public const string HDRKeyCLBVALUE_Success = "Success";
			public const string HDRKeyCLBVALUE_Failure = "Failure";
		}

		/// <summary>
		/// Forgets what the task process reported about helpers and applications, so that the next
		/// read asks it again.
		/// </summary>
		public void Refresh()
		{
			fileHelpers.Clear();
			fileApps.Clear();
			allPossibleApps = new List<AppId>();
		}

		/// <summary>
		/// The settings editor's rows for the printer's additional settings, with the defaults that
		/// LoadAdditionalSettings gives a missing entry.
		/// </summary>
		internal void CreateUIFromIniAdditional(PropertyItemList list, in IniFile from)
		{
			list.AddBool(null, Tags.ADDITIONAL_SETTINGS, Tags.rememberPrinterNameAndSettings, T._("Remember the printer and its settings"), from.GetBool(Tags.ADDITIONAL_SETTINGS, Tags.rememberPrinterNameAndSettings, true));
			list.AddBool(null, Tags.ADDITIONAL_SETTINGS, Tags.printCoverPage, T._("Print a cover page before each file"), from.GetBool(Tags.ADDITIONAL_SETTINGS, Tags.printCoverPage, false));
			list.AddString(null, Tags.ADDITIONAL_SETTINGS, Tags.coverPageTemplate, T._("Cover page template"), from.GetString(Tags.ADDITIONAL_SETTINGS, Tags.coverPageTemplate, Tags.defaultCoverPageTemplate));
			list.AddBool(null, Tags.ADDITIONAL_SETTINGS, Tags.printFolderCoverPage, T._("Print a cover page before each folder"), from.GetBool(Tags.ADDITIONAL_SETTINGS, Tags.printFolderCoverPage, false));
			list.AddString(null, Tags.ADDITIONAL_SETTINGS, Tags.folderCoverPageTemplate, T._("Folder cover page template"), from.GetString(Tags.ADDITIONAL_SETTINGS, Tags.folderCoverPageTemplate, Tags.defaultFolderCoverPageTemplate));
			list.AddBool(null, Tags.ADDITIONAL_SETTINGS, Tags.printReportPage, T._("Print a report page after the run"), from.GetBool(Tags.ADDITIONAL_SETTINGS, Tags.printReportPage, true));
		}
	
	}
}
