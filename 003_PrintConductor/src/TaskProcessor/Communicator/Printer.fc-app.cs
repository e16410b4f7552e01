using System.Collections.Generic;
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace TaskProcessor.Communicator
{
	// The members of Printer that the app calls and no file held (added by fc-app while fc-tp was idle).
	partial class Printer
	{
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
