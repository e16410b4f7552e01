/*
 * Builds INI print commands for Printer, sends them through SendCommand, and turns each reply into
 * a return code and a list of printed files. PrintFile and PrintFileList both return
 * rc_ProcessBusy while executorDoing is set. Otherwise they fill a command from the current fields
 * and PrintRange, then append the worker log file to log and delete it. The file-type tables read
 * through FileHelpers, FileApps and AllPossibleApps are filled lazily by TryLoadInfo on first
 * access. CanPrintFile uses those tables to report whether a file type has a helper, or which app
 * is missing or has the wrong version.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Utils;

namespace TaskProcessor.Communicator
{
	public partial class Printer : TaskInvoker
	{
		/// <summary>
		/// Appended after srcPwd to the filePwd list of each PrintFile command.
		/// </summary>
		internal List<string> SecondaryPrinters;
		internal PrintRange PrintRange;
		/// <summary>
		/// Handed to PrintRange.SavePrintSetting and reloaded from additional settings with a
		/// default of true.
		/// </summary>
		bool rememberPrinterNameAndSettings = true;
		/// <summary>
		/// A non-empty map marks the file-type info as loaded; see TryLoadInfo.
		/// </summary>
		Dictionary<Utils.FileType, List<Utils.HelperId> >		fileHelpers = new Dictionary<FileType, List<HelperId> >();
		/// <summary>
		/// Maps a file type to the apps that could open it but whose status is not CanUsed, paired
		/// with that status.
		/// </summary>
		Dictionary<Utils.FileType, List<Tuple<AppId, AppStatus>>>	fileApps = new Dictionary<FileType, List<Tuple<AppId, AppStatus>>>();
		List<Utils.AppId>										allPossibleApps = new List<AppId>();

		public bool RememberPrinterNameAndSettings
		{
			get { return rememberPrinterNameAndSettings; }
			set { rememberPrinterNameAndSettings = value; }
		}

		public Printer()
		{
			rememberPrinterNameAndSettings = true;
			fileHelpers     = new Dictionary<FileType, List<HelperId>>();
			fileApps        = new Dictionary<FileType, List<Tuple<AppId, AppStatus>>>();
			allPossibleApps = new List<AppId>();
			CoverPageTemplate = "";
			FolderCoverPageTemplate = "";
			PrintRange = new PrintRange(this);
		}

		public virtual Utils.ERetcode PrintFile(string filepath, string archive, PrintFileParam pfp = null)
		{
			// Nothing is sent while another command is running.
			if (executorDoing)
				return ERetcode.rc_ProcessBusy;

			var printCommand = new Utils.IniFile();
			printCommand.SetString(Tags.Command, Tags.fileName, Tags.PRINT_CMD);
			printCommand.SetString(Tags.Command, Tags.filepath, filepath);
			// archpath is written only for a non-empty archive.
			if (!archive.IsNullOrEmpty())
			{
				printCommand.SetString(Tags.Command, Tags.archpath, archive);
			}
			printCommand.SetInt(Tags.Command, Tags.rasterizationResolution, rasterizationResolution);
			printCommand.SetString(Tags.Command, Tags.pageRange, pageRange);
			printCommand.SetBool(Tags.Command, Tags.printCoverPage, PrintCoverPage);
			SavePrintSetting(printCommand, Tags.Command);

			// SetStringList writes srcPwd under filePwd, then AddStringList appends
			// SecondaryPrinters to the same key.
			printCommand.SetStringList(Tags.Command, Tags.filePwd, srcPwd);
			printCommand.AddStringList(Tags.Command, Tags.filePwd, SecondaryPrinters);
			printCommand.SetStringList(Tags.Command, Tags.killProcess_name, killProcessNames);
			printCommand.SetStringList(Tags.Command, Tags.killProcess_cmdLinePart, killProcessCmdLines);
			printCommand.SetInt(Tags.Command, Tags.killProcess_timeout, (int)killProcessTimeout);
			// Merged after the built-in entries, so the nameForOutput check below reads the
			// combined command.
			if (pfp != null && pfp.additionalIni != null)
				printCommand.Add(pfp.additionalIni);

			// A command that asks for nameForOutput gets addCoverPage in OutputSettings forced
			// off.
			if (printCommand.GetBool(Tags.Command, Tags.nameForOutput, false))
			{
				printCommand.SetBool(Tags.OutputSettings, Tags.addCoverPage, false);
			}

			// The reply is read back from printCommand itself, so the Result and per-file sections
			// below come from the same object.
			var rc = SendCommand(printCommand);

			// The worker's log is appended to log when there is one and then deleted, whether or
			// not the command succeeded.
			log?.AppendFrom(logTPFilepath);
			Utils.Func.DeleteFile(logTPFilepath);

			if (rc == ERetcode.rc_Ok)
			{
				log?.Ok(ErrMsgs.MSG_OK);
                
				// Printed-file details are collected only when pfp is given; otherwise they are
				// dropped.
				if (pfp != null)
				{
					// The count comes from Result.files; each file has its own section
					// File_Array+i with printedFilepath, filetype (default -1) and filecolor
					// (default 0). For example, files=2 reads sections File_Array+0 and
					// File_Array+1.
					var infoFilesCount = printCommand.GetInt(Tags.Result, Tags.files, 0);
					for (int i = 0; i < infoFilesCount; i++)
					{
						var fileIndex = Tags.File_Array + i;
						var filepath_ = printCommand.GetString(fileIndex, Tags.printedFilepath, "");
						var filetype_ = (Utils.FileType)printCommand.GetInt(fileIndex, Tags.filetype, -1);
						var filecolor = printCommand.GetInt(fileIndex, Tags.filecolor, 0);
						if (pfp.printedFiles == null)
							pfp.printedFiles = new List<Tuple<string, Utils.FileType, int>>();
						pfp.printedFiles.Add(new Tuple<string, Utils.FileType, int>(filepath_, filetype_, filecolor));
					}
				}
			}
			else
			{
				log?.Error(ErrMsgs.MSG_ERROR + Utils.Func.GetErrorCodeString(rc) + ErrMsgs.MSG_DOT);
			}
			log?.Log(ErrMsgs.MSG_DOT);

			return rc;
		}

		public virtual Utils.ERetcode PrintFileList(Utils.IniFile flist, List<Tuple<string, Utils.FileType, int>> printedFiles, List<Tuple<string, Utils.ERetcode>> failedFiles)
		{
			if (executorDoing)
				return ERetcode.rc_ProcessBusy;

			var printCommand = new Utils.IniFile();
			printCommand.SetString(Tags.Command, Tags.fileName, Tags.PRINT_FLIST_CMD);
			printCommand.SetInt(Tags.Command, Tags.rasterizationResolution, rasterizationResolution);

			SavePrintSetting(printCommand, Tags.Command);
			// The job's copies, not the app's copy count: one for each set of a by-set run
			// (SinglePrintJob.Print); a document's own copies stand in its FILE_n section.
			printCommand.SetInt(Tags.Command, "Copies", tpData.numCopies);

			// flist is merged after the command settings, so its entries travel in the same
			// command.
			printCommand.Add(flist);
			var rc = SendCommand(printCommand);

			log?.AppendFrom(logTPFilepath);
			Utils.Func.DeleteFile(logTPFilepath);

			if (rc == ERetcode.rc_Ok)
			{
				log?.Ok(ErrMsgs.MSG_OK);

				// Unlike PrintFile, the list reply keeps each file as one key File_Array+i in
				// Result, and the last argument picks the field: 0 path, 1 type (default 401), 2
				// color (default 0). The count comes from Result.printedFiles. Entries are added
				// only when printedFiles is not null.
				var infoFilesCount = printCommand.GetInt(Tags.Result, Tags.printedFiles, 0);
				for (int i = 0; i < infoFilesCount; i++)
				{
					var fileIndex   = Tags.File_Array + i;
					var filepath_ = printCommand.GetString(Tags.Result, fileIndex, "");
					var filetype_ = (Utils.FileType)printCommand.GetInt(Tags.Result, fileIndex, 401, 1);
					var filecolor = printCommand.GetInt(Tags.Result, fileIndex, 0, 2);
					if (printedFiles != null)
						printedFiles.Add(new Tuple<string, Utils.FileType, int>(filepath_, filetype_, filecolor));
				}
			}
			else
			{
				log?.Error(ErrMsgs.MSG_ERROR + Utils.Func.GetErrorCodeString(rc) + ErrMsgs.MSG_DOT);
			}
			log?.Log(ErrMsgs.MSG_DOT);

			return rc;
		}

		public override void LoadCommunicatorSetting(Utils.IniFile ini, string section, bool iniFileReadenOk)
		{
			base.LoadCommunicatorSetting(ini, section, iniFileReadenOk);
		}

		public void LoadPrintSetting(Utils.IniFile ini, string section)
		{
			PrintRange.Load(ini, section);
		}

		/// <summary>
		/// Also writes the settings of each print command: an app that keeps its own print
		/// settings (printer, copies, duplex, trays ...) adds them by overriding it.
		/// </summary>
		public virtual void SavePrintSetting(Utils.IniFile ini, string section)
		{
			PrintRange.SavePrintSetting(ini, section, RememberPrinterNameAndSettings);
		}

		public override void LoadAdditionalSettings(Utils.IniFile ini)
		{
			base.LoadAdditionalSettings(ini);

			// Absent keys give these defaults: remember true, cover and folder cover pages off,
			// report page on, templates from the Tags defaults.
			RememberPrinterNameAndSettings = ini.GetBool(Tags.ADDITIONAL_SETTINGS, Tags.rememberPrinterNameAndSettings, true);
			PrintCoverPage = ini.GetBool(Tags.ADDITIONAL_SETTINGS, Tags.printCoverPage, false);
			CoverPageTemplate = ini.GetString(Tags.ADDITIONAL_SETTINGS, Tags.coverPageTemplate, Tags.defaultCoverPageTemplate);
			PrintFolderCoverPage = ini.GetBool(Tags.ADDITIONAL_SETTINGS, Tags.printFolderCoverPage, false);
			FolderCoverPageTemplate = ini.GetString(Tags.ADDITIONAL_SETTINGS, Tags.folderCoverPageTemplate, Tags.defaultFolderCoverPageTemplate);
			PrintReportPage = ini.GetBool(Tags.ADDITIONAL_SETTINGS, Tags.printReportPage, true);
		}

		public override void SaveAdditionalSettings(Utils.IniFile ini)
		{
			base.SaveAdditionalSettings(ini);

			// Uses the same six keys that LoadAdditionalSettings reads, so a save followed by a
			// load returns the same values.
			ini.SetBool(Tags.ADDITIONAL_SETTINGS, Tags.rememberPrinterNameAndSettings, RememberPrinterNameAndSettings);
			ini.SetBool(Tags.ADDITIONAL_SETTINGS, Tags.printCoverPage, PrintCoverPage);
			ini.SetBool(Tags.ADDITIONAL_SETTINGS, Tags.printFolderCoverPage, PrintFolderCoverPage);
			ini.SetString(Tags.ADDITIONAL_SETTINGS, Tags.coverPageTemplate, CoverPageTemplate);
			ini.SetString(Tags.ADDITIONAL_SETTINGS, Tags.folderCoverPageTemplate, FolderCoverPageTemplate);
			ini.SetBool(Tags.ADDITIONAL_SETTINGS, Tags.printReportPage, PrintReportPage);
		}

		protected override void OnFillGlobalSettings(Utils.IniFile ini)
		{
			base.OnFillGlobalSettings(ini);
			// The CAD SHX font options and the language are added after the base class's global
			// entries.
			ini.SetBool(Tags.GLOBAL_SETTINGS, Tags.cad_tryUseSHXFonts , cad_tryUseSHXFonts);
			ini.SetStringList(Tags.GLOBAL_SETTINGS, Tags.cad_SHXFontFolders, cad_SHXFontFolders);
			ini.SetString(Tags.GLOBAL_SETTINGS, "Language", language);
		}

		internal Dictionary<Utils.FileType, List<Utils.HelperId>> FileHelpers
		{
			get
			{
				// Each of these getters calls TryLoadInfo first, which sends a command only while
				// fileHelpers is empty.
				TryLoadInfo();
				return fileHelpers;
			}
		}

		Dictionary<Utils.FileType, List<Tuple<AppId, AppStatus>>> FileApps
		{
			get
			{
				TryLoadInfo();
				return fileApps;
			}
		}

		internal List<Utils.AppId> AllPossibleApps
		{
			get
			{
				TryLoadInfo();
				return allPossibleApps;
			}
		}

		internal Utils.ERetcode TryLoadInfo()
		{
			// The Unknown fallback entry written on failure also makes the map non-empty, so a
			// failed query is not retried.
			if (!fileHelpers.IsNullOrEmpty())
				return Utils.ERetcode.rc_Ok;

			var        get    = new Utils.IniFile();
			get.SetString(Tags.Command, Tags.fileName, Tags.PRINT_FILE_HELPERS_CMD);

			var rc = SendCommand(get);
			if (rc != ERetcode.rc_Ok)
			{
				log?.Error(ErrMsgs.MSG_CONFIG_READ_ERROR + Func.GetErrorCodeString(rc) + ErrMsgs.MSG_CONFIG_FALLBACK_TO_UNKNOWN);
				// On a failed command the map holds only Unknown mapped to [Unknown], and the
				// error code is returned.
				fileHelpers[Utils.FileType.Unknown] = new List<Utils.HelperId> { Utils.HelperId.Unknown };
				return rc;
			}

			// Each helper list sits in Result under a name made of the File_Array prefix followed
			// by a file type name.
			var names = get.EnumNames(Tags.Result, Tags.File_Array);
			if (names.IsNullOrEmpty())
			{
				fileHelpers[Utils.FileType.Unknown] = new List<Utils.HelperId> { Utils.HelperId.Unknown };
				// An empty name list leaves the same Unknown fallback and returns
				// rc_InternalError.
				return Utils.ERetcode.rc_InternalError;
			}

			foreach (var name in names)
			{
				// Names no longer than the File_Array prefix are skipped. After the prefix is
				// dropped, the rest must parse as a FileType (case-insensitive) or the name is
				// ignored.
				if (name.Length <= Tags.File_Array.Length) continue;

				var ftype = Utils.FileType.Unknown;
				if (Enum.TryParse(name.Substring(Tags.File_Array.Length), true, out ftype))
					fileHelpers[ftype] = get.GetEnumList<Utils.HelperId>(Tags.Result, name);
			}

			// Becomes null when GetEnumList yields null, and the app loop below is then skipped.
			allPossibleApps = get.GetEnumList<Utils.AppId>(Tags.Result, Tags.All_Possible_Apps_Type)?.ToList();

			if (allPossibleApps != null)
				foreach (var appId in allPossibleApps)
				{
					// Only apps whose status is not CanUsed are recorded, once per extension in
					// their semicolon-separated exts. For example, exts "a;b" gives two type
					// lookups, and an extension whose type can't be resolved is skipped.
					var info = appInfo.GetAppInfo(appId);
					if (info != null)
						if (info.status != AppStatus.CanUsed)
							foreach (var ext in info.exts.Split(';'))
							{
								var ftype = Utils.FileType.Unknown;
								if (fileInfo.GetFileType(ext, out ftype) == Utils.ERetcode.rc_Ok)
								{
									if (!fileApps.ContainsKey(ftype))
										fileApps.Add(ftype, new List<Tuple<AppId, AppStatus>>());
									fileApps[ftype].Add(new Tuple<AppId, AppStatus>(appId, info.status));
								}
							}
				}

			return Utils.ERetcode.rc_Ok;
		}

		/// <summary>
		/// Returns true only when a helper exists for the file's type. Otherwise rc stays
		/// rc_UnsupportedFileType unless FileApps lists an app for the type. In that case the first
		/// app sets needApp, and rc becomes rc_IncompatibleAppVersion for WrongVersion or
		/// rc_ApplicationIsNotInstalled for any other status.
		/// </summary>
		public bool CanPrintFile(string filepath, out Utils.FileType fileType, out Utils.AppId needApp, out Utils.ERetcode rc)
		{
			needApp = Utils.AppId.Unknown;
			rc = Utils.ERetcode.rc_UnsupportedFileType;

			if (GetFileType(filepath, fileInfo, out fileType) == Utils.ERetcode.rc_Ok)
			{
				if (FileHelpers.ContainsKey(fileType))
				{
					rc = Utils.ERetcode.rc_Ok;
					return true;
				}

				if (FileApps.ContainsKey(fileType))
					foreach (var pair in FileApps[fileType])
					{
						needApp = pair.Item1;
						rc = pair.Item2 == AppStatus.WrongVersion ? Utils.ERetcode.rc_IncompatibleAppVersion : Utils.ERetcode.rc_ApplicationIsNotInstalled;
						break;
					}
			}
			return false;
		}

		/// <summary>
		/// Set by LoadAdditionalSettings; PrintCoverPage is also written into each PrintFile
		/// command.
		/// </summary>
		internal bool PrintReportPage { get; set; }
		internal bool PrintCoverPage { get; set; }
		internal string CoverPageTemplate { get; set; }
		internal bool PrintFolderCoverPage { get; set; }
		internal string FolderCoverPageTemplate { get; set; }
	}
}
