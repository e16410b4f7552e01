using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Utils;
using Utils.Controls;

namespace TaskProcessor.Communicator
{
	// The members of Printer that the app calls and no file held (added by app-build while fc-app was idle).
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
	}
}
