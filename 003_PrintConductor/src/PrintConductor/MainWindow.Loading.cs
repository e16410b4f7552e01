/*
 * Loads paths, folders and saved list rows into the window's file list, and runs the window's
 * start-up, system-menu and shutdown sequences. A load goes from LoadFilesOrFolders through
 * AddFolderToList and AddFileToList to AddFile, which applies the file masks and
 * printProcessor.CanPrintFile before adding a FileEntry to files. Each outcome is counted in one
 * shared LoadingFilesInfo, and ReportLoadingFailures reads it afterwards. PcStatus is the shared
 * state: loops stop on Cancelling, and the Terminating value makes a timer close the window once
 * printProcessor is no longer busy.
 */
using System.Collections.Concurrent;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Shell;
using System.Windows.Threading;
using System.Linq;
using Utils;
using Utils.Localization;
using PrintConductor;
using static Utils.Archive;

namespace PrintConductor
{
	public partial class MainWindow : Window, INotifyPropertyChanged
	{
		/// <summary>
		/// Win32 system-command message and its move command; WihProc compares the whole wParam of
		/// WM_SYSCOMMAND with these values.
		/// </summary>
		const int WM_SYSCOMMAND = 0x0112;
		const int SC_MOVE = 0xF010;

		/// <summary>
		/// IDs of the items appended to the system menu in MainWindow_Loaded_Initial; WihProc
		/// matches them in the same switch as SC_MOVE, so they must stay distinct from it.
		/// </summary>
		const int EditIniFileCommandId = 1024;
		const int ViewLogCommandId = 1025;
		const int PrinterInfoCommandId = 1026;
		const int SupportTicketCommandId = 1027;

		#region INotifyPropertyChanged

		/// <summary>
		/// Subscriptions are stored in propertyChangedHandler, which OnPropertyChanged invokes;
		/// with no subscriber nothing is raised.
		/// </summary>
		public event PropertyChangedEventHandler PropertyChanged
		{
			add { propertyChangedHandler += value; }
			remove { propertyChangedHandler -= value; }
		}

		protected virtual void OnPropertyChanged(string propertyName)
		{
			if (propertyChangedHandler != null)
				propertyChangedHandler(this, new PropertyChangedEventArgs(propertyName));
		}

		#endregion

		/// <summary>
		/// Expands %NAME% environment references, then replaces each alternate directory separator
		/// character with App.Name.
		/// </summary>
		internal string Macro(string path)
		{
			return Environment.ExpandEnvironmentVariables(path).Replace(LongPath.DirectorySeparatorCharAlt.ToString(), App.Name);
		}

		/// <summary>
		/// Each of the three LogSummary values maps to its LogTags text passed through T._; any
		/// other value falls back to the enum member's name.
		/// </summary>
		internal static string LogSummaryToString(LogSummary summaryForLog)
		{
			switch (summaryForLog)
			{
				case LogSummary.Summary: return T._(LogTags.summary);
				case LogSummary.SummaryWithoutPages: return T._(LogTags.summaryWithoutPages);
				case LogSummary.PerFolder: return T._(LogTags.summaryPerFolder);
			}

			return summaryForLog.ToString();
		}

		#region Loading files

		/// <summary>
		/// Strings are loaded as paths, each either a folder or a file; any other TItem is read as
		/// saved list rows. Returns the number of files actually added. The grid is unbound while
		/// rows are added and bound again at the end.
		/// </summary>
		int LoadFilesOrFolders<TItem>(FilesOrFoldersToLoad kind, IEnumerable<TItem> items, List<string> includeFilesMask = null, int rootLength = 0)
		{
			var info = new LoadingFilesInfo();

			// Every loop below checks for Cancelling between items, and AddFileToList pumps UI
			// events, so a cancel made during the load stops it.
			PcStatus = GlobalStatus.LoadingFiles;
			FileList.DataContext = null;

			var startTime = DateTime.Now;

			try
			{
				if (typeof(TItem) == typeof(string))
				{
					foreach (var path in items as IEnumerable<string>)
					{
						if (PcStatus == GlobalStatus.Cancelling)
							break;

						if (LongDirectory.Exists(path))
							AddFolderToList(kind, path, includeFilesMask, rootLength, info, startTime);
						else
							AddFileToList(path, null, false, null, includeFilesMask, rootLength, info, startTime);
					}
				}
				else
				{
					foreach (var fee in items as List<FileEntry_Exchange>)
					{
						if (PcStatus == GlobalStatus.Cancelling)
							break;

						// Pause rows go straight into files, bypassing AddFile, so they are not
						// counted in info.
						if (fee.listItemType == FileEntry.ListItemType.Pause)
						{
							files.Add(FileEntry.GetPause());
							continue;
						}

						Entry arcEntry = null;

						// Rows that came from an archive are rebuilt as an Entry, so AddFile
						// builds the FileEntry from it instead of reading the file from disk.
						if (!fee.archive.IsNullOrEmpty())
						{
							arcEntry = new Entry
							{
								path = fee.path,
								archive = fee.archive,
								size = fee.size,
								lastModifiedTime = fee.lastModifiedTime,
								mailDeliveryTime = fee._mailDeliveryTime
							};
						}

						var index = AddFileToList(fee.path, arcEntry, false, fee, includeFilesMask, rootLength, info, startTime);

						// The saved state is copied onto the new row; pages is copied only when
						// positive, so a zero never replaces the count of the new entry.
						if (index != -1)
						{
							var entry = files[index];

							entry.RootLength = fee.root;

							if (fee.pages > 0)
								entry.pages = fee.pages;

							entry.status = fee.status;
							entry.isTemporaryInCurrentSession = fee.isTemporaryInCurrentSession;

							if (fee.separateSettings != null)
								entry.separateSettings = fee.separateSettings;
						}
					}
				}
			}
			catch { }

			// The report is posted at ContextIdle only when some file was not added, so the list
			// is shown first; for example 10 tried and 8 added gives a report.
			FileList.DataContext = files;
			LoadFilesPanelVisible = Visibility.Collapsed;
			PcStatus = GlobalStatus.Idle;

			if (info.total_Files != info.success_Files)
				Dispatcher.BeginInvoke(new Action(() => ReportLoadingFailures(info, startTime)), DispatcherPriority.ContextIdle);

			return info.success_Files;
		}

		/// <summary>
		/// Skip masks are checked first, so they win over include masks. With no include list every
		/// file that is not skipped passes; with an empty include list every file is skipped.
		/// Example: skip "~*" and include "*.pdf" gives "~a.pdf" skipped, "b.pdf" kept and "c.doc"
		/// skipped.
		/// </summary>
		bool IsFileSkipped(string path, in List<string> includeFilesMask)
		{
			var fileName = LongPath.GetFileName(path);

			foreach (var mask in skipFilesMask)
			{
				if (Func.IsMatchFilenameWithWildCards(fileName, mask, false))
					return true;
			}

			if (includeFilesMask != null)
			{
				foreach (var mask in includeFilesMask)
				{
					if (Func.IsMatchFilenameWithWildCards(fileName, mask, false))
						return false;
				}

				return true;
			}

			return false;
		}

		/// <summary>
		/// Checks run in a fixed order: masks, then printProcessor.CanPrintFile, then building the
		/// entry, then adding it. The first failing check's code is returned for AddFileToList to
		/// count, and index stays -1 unless the result is rc_Ok.
		/// </summary>
		ERetcode AddFile(string path, out AppId appId, out int index, in List<string> includeFilesMask, int rootLength, in Entry arcEntry, in FileEntry_Exchange fee)
		{
			appId = AppId.Unknown;
			index = -1;

			if (IsFileSkipped(path, in includeFilesMask))
				return ERetcode.rc_FileTypeDisabled;

			FileType fileType;
			ERetcode retcode;

			if (!printProcessor.CanPrintFile(path, out fileType, out appId, out retcode))
				return retcode;

			FileEntry entry;

			try
			{
				if (arcEntry == null)
				{
					// A file missing from disk gives rc_FileNotFound; an exception while building
					// the entry gives rc_FileLoadingFailed, which AddFileToList counts under its
					// default case.
					var fileInfo = new LongFileInfo(path);

					if (!fileInfo.Exists)
						return ERetcode.rc_FileNotFound;

					entry = new FileEntry(fileType, fileInfo, rootLength);

					// The delivery time is set only while its column is visible. Saved rows supply
					// it from the exchange data. New files read it from metadata, but only when
					// the FileEntry did not set it already (still MinValue). A failed read or
					// parse leaves MinValue.
					if ((entry.docType == FileType.Msg || entry.docType == FileType.Eml) && IsMailDeliveryTimeVisible)
					{
						if (fee != null)
						{
							if (fee._mailDeliveryTime.HasValue)
								entry.mailingDeliverytime = fee._mailDeliveryTime.Value;
						}
						else if (entry.mailingDeliverytime == DateTime.MinValue)
						{
							// The loading panel is shown before the metadata read, not only after
							// the one-second threshold in AddFileToList.
							LoadFilesPanelVisible = Visibility.Visible;

							List<string> fields = null;
							Dictionary<string, string> metadata;
							DateTime deliveryTime;

							if (printProcessor.GetFileMetadata(path, in fields, "MailMetadata", out metadata) == 0
								&& metadata.ContainsKey("DeliveryTime")
								&& DateTime.TryParse(metadata["DeliveryTime"], out deliveryTime))
							{
								entry.mailingDeliverytime = deliveryTime;
							}
						}
					}
				}
				else
				{
					entry = new FileEntry(fileType, arcEntry);
				}
			}
			catch
			{
				return ERetcode.rc_FileLoadingFailed;
			}

			// With UniqueContent set, adding an entry already in the list leaves the count
			// unchanged, and comparing the counts detects that. Without it, duplicates are added.
			var countBefore = files.Count;
			files.Add(entry);

			if (files.UniqueContent && files.Count == countBefore)
				return ERetcode.rc_FileAlreadyExists;

			// The new entry is last, so Count - 1 is its index; LoadFilesOrFolders uses it to
			// update the row.
			index = files.Count - 1;
			return ERetcode.rc_Ok;
		}

		/// <summary>
		/// Adds one file (or one archive entry) and counts the outcome in info; returns the index
		/// of the new entry, or -1 when the file was skipped, failed or was already listed.
		/// </summary>
		int AddFileToList(string path, Entry arcEntry, bool fromArchive, FileEntry_Exchange fee, List<string> includeFilesMask, int rootLength, LoadingFilesInfo info, DateTime startTime)
		{
			// Counted before any check. Every AddFile result raises exactly one of success,
			// duplicate, disabled or fail, so total equals their sum.
			info.total_Files++;

			// The loading panel appears only for loads that take longer than a second.
			if ((DateTime.Now - startTime).TotalSeconds > 1 && LoadFilesPanelVisible != Visibility.Visible)
				LoadFilesPanelVisible = Visibility.Visible;
			// DoEvents lets queued UI work run, so the path repaints and a Cancel click can change
			// PcStatus before the next item's check.
			LoadingFile_txt.Text = path;
			DispatcherHelper.DoEvents();

			AppId appId;
			int index;
			switch (AddFile(path, out appId, out index, in includeFilesMask, rootLength, in arcEntry, in fee))
			{
				case ERetcode.rc_Ok:
					info.success_Files++;
					return index;
				case ERetcode.rc_FileAlreadyExists:
					info.duplicate_Files++;
					break;
				case ERetcode.rc_FileTypeDisabled:
					info.disabled_Files++;
					break;
				case ERetcode.rc_FileNotFound:
					info.fail_Files++;
					info.notFound_Files.Add(path);
					break;
				// For the report, the extension is paired with the application ID that
				// CanPrintFile returned.
				case ERetcode.rc_ApplicationIsNotInstalled:
					info.fail_Files++;
					info.notInstalledApp_FilesCount++;
					info.notInstalledApp_Files.Add(path);
					info.notInstalledApp_Exts0.Add(new Tuple<string, AppId>(LongPath.GetExtension(path), appId));
					break;
				case ERetcode.rc_UnsupportedFileType:
				case ERetcode.rc_FileFormatNotSupported:
					info.fail_Files++;
					info.notSupported_FilesCount++;
					info.notSupported_Files.Add(path);
					// The raw _Exts0 lists are filled here; ReportLoadingFailures reads
					// notSupported_Exts and notInstalledApp_Exts only after info.Prepare().
					info.notSupported_Exts0.Add(LongPath.GetExtension(path));
					break;
				default:
					info.fail_Files++;
					info.otherErrorLoaded_Files.Add(path);
					break;
			}
			return -1;
		}

		/// <summary>
		/// Adds the files of a folder and of its subfolders, in name order.
		/// </summary>
		void AddFolderToList(FilesOrFoldersToLoad kind, string folder, List<string> includeFilesMask, int rootLength, LoadingFilesInfo info, DateTime startTime)
		{
			// If the folder cannot be listed, the folder itself counts as one tried file and one
			// not-found failure, and nothing under it is added.
			string[] paths;
			try
			{
				paths = LongDirectory.GetFiles(folder, "*", System.IO.SearchOption.AllDirectories);
			}
			catch
			{
				info.total_Files++;
				info.fail_Files++;
				info.notFound_Files.Add(folder);
				return;
			}

			// StrCmpLogicalW orders digit runs by numeric value, so "page2.pdf" comes before
			// "page10.pdf", as Windows Explorer sorts them.
			Array.Sort(paths, (a, b) => NativeMethods.StrCmpLogicalW(a, b));
			foreach (var path in paths)
			{
				if (PcStatus == GlobalStatus.Cancelling)
					break;

				AddFileToList(path, null, false, null, includeFilesMask, rootLength, info, startTime);
			}
		}

		/// <summary>
		/// Tells the user which files could not be added and why.
		/// </summary>
		void ReportLoadingFailures(LoadingFilesInfo info, DateTime startTime)
		{
			// Must run before the _Exts lists below are read.
			info.Prepare();

			// The first line is for example "8 of 10 file(s) added.", followed by one line or
			// block per category that is not empty.
			var text = string.Format(T._("{0} of {1} file(s) added."), info.success_Files, info.total_Files);
			if (info.duplicate_Files > 0)
				text += "\n" + string.Format(T._("Already in the list: {0}"), info.duplicate_Files);
			if (info.disabled_Files > 0)
				text += "\n" + string.Format(T._("Skipped by the file masks: {0}"), info.disabled_Files);
			if (!info.notFound_Files.IsEmpty())
				text += "\n" + T._("Not found:") + "\n  " + string.Join("\n  ", info.notFound_Files);
			if (!info.notSupported_Exts.IsEmpty())
				text += "\n" + T._("Unsupported file types:") + " " + string.Join(", ", info.notSupported_Exts);
			if (!info.notInstalledApp_Exts.IsEmpty())
				text += "\n" + T._("Needs an application that is not installed:") + " " + string.Join(", ", info.notInstalledApp_Exts.Select(x => x.Item1 + " (" + x.Item2 + ")"));
			if (info.upgradeOffice2007)
				text += "\n" + T._("Microsoft Office 2007 needs Service Pack 2 or later.");
			if (!info.otherErrorLoaded_Files.IsEmpty())
				text += "\n" + T._("Could not be loaded:") + "\n  " + string.Join("\n  ", info.otherErrorLoaded_Files);

			// The elapsed time goes only into the log, not into the message box.
			log.Warning(text + string.Format(" ({0:0.0} s)", (DateTime.Now - startTime).TotalSeconds));
			StyledMessageBox.Show(text, T._("Adding files"), StyledMessageBox.ButtonKind.OK, MessageBoxImage.Warning);
		}

		#endregion Loading files

		#region Event handlers

		/// <summary>
		/// First stage of the start: the print processor is set up, the window hook is installed so
		/// WM_SYSCOMMAND reaches WihProc, the first settings and the log are set up, and the menu
		/// items are appended. Then the rest of the start is posted.
		/// </summary>
		void MainWindow_Loaded_Initial(object sender, RoutedEventArgs e)
		{
			#region Init

			printProcessor.Setup(App.Name, log, false);

			var wih = this.GetWindowHandle();

			HwndSource.FromHwnd(wih).AddHook(new HwndSourceHook(WihProc));

			LoadSettings1();

			#endregion Init

			log.Setup();

			// add menu items

			var hMenu = NativeMethods.GetSystemMenu(wih, false);
			// A separator followed by four items whose IDs are the command constants that WihProc
			// handles.
			NativeMethods.AppendMenu(hMenu, (uint)NativeMethods.MenuFlags.MF_SEPARATOR, 0, "");
			NativeMethods.AppendMenu(hMenu, (uint)NativeMethods.MenuFlags.MF_STRING, (uint)EditIniFileCommandId, T._("Edit settings..."));
			NativeMethods.AppendMenu(hMenu, (uint)NativeMethods.MenuFlags.MF_STRING, (uint)ViewLogCommandId, T._("View Log..."));
			NativeMethods.AppendMenu(hMenu, (uint)NativeMethods.MenuFlags.MF_STRING, (uint)PrinterInfoCommandId, T._("Printer Info..."));
			NativeMethods.AppendMenu(hMenu, (uint)NativeMethods.MenuFlags.MF_STRING, (uint)SupportTicketCommandId, T._("Support Ticket"));

			UpdateCaptionResources();

			Dispatcher.BeginInvoke(new Action(MainWindow_Loaded_Initial_Postponed), DispatcherPriority.ContextIdle);  // async calls to avoid GUI hangs
		}

		/// <summary>
		/// The rest of the start, once the window is shown: INI settings, printers, the last
		/// session and command-line files, the featured product and the update check.
		/// </summary>
		void MainWindow_Loaded_Initial_Postponed()
		{
			// The INI settings are loaded before the printer list and files, which read
			// printProcessor.settings.
			LoadSettings();
			MainWindowLoaded_LoadFilesAndOptions();
			LoadFeaturedProducts();
			StartCheckForUpdates();
		}

		/// <summary>
		/// With a remembered list, the restored list is written back at once, so it survives even
		/// if this run ends abnormally.
		/// </summary>
		bool CreateSessionOnStartup()
		{
			return rememberFileList && !files.IsEmpty();
		}

		void SaveList()
		{
			SerializeFilelist(settings.FolderPath + "\\" + last_session_list_name);
		}

		void DeleteSavedList()
		{
			Func.DeleteFile(settings.FolderPath + "\\" + last_session_list_name);
		}

		string ExplainFailure
		{
			get { return "\n" + T._("Check that the printer is installed and that its driver works."); }
		}

		void CreateSupportTicket(object sender, RoutedEventArgs e)
		{
			Process.Start(app.GetContactSupportLink("SupportTicket", "Support ticket"));
		}

		void MainWindowLoaded_LoadFilesAndOptions()
		{
			// If the printer list cannot be loaded, the process is killed at once; Closing does
			// not run, so nothing is saved or restored.
			if (LoadPrinterList(printProcessor.settings.PrinterName) != 0)
				Process.GetCurrentProcess().Kill();

			// When no printer name is stored, the printer currently shown in the combo box is
			// used.
			if (printProcessor.settings.PrinterName.IsNullOrEmpty())
				printProcessor.settings.PrinterName = SelectPrinter_cbx.Text;

			// The current default DEVMODE is kept in savedDevMode before the remembered one is
			// made the default; MainWindow_Closing writes savedDevMode back. A failure here is
			// only logged.
			if (printProcessor.RememberPrinterNameAndSettings && !printProcessor.settings.PrinterDevmode.IsNullOrEmpty())
			{
				// remember user's print settings at the time when application closed

				savedDevMode = PrinterWrapper.GetDevmode(printProcessor.settings.PrinterName);

				string errorDetails;
				if (!PrinterWrapper.SetSettingsAsDefault(printProcessor.settings.PrinterName, printProcessor.settings.PrinterDevmode, out errorDetails))
					log.Error("Could not set default printer's settings:\n" + errorDetails + ExplainFailure);
			}

			// The setter ignores assignments once the status is Terminating.
			if (PcStatus != GlobalStatus.Idle)
				PcStatus = GlobalStatus.Idle;

			UpdateCaptionResources();
			LoadSettings2();

			// The restored list keeps its rows' statuses: its printed rows are taken off.
			RemovePrintedItemsFromLst();

			if (CreateSessionOnStartup())
				Application.Current.Dispatcher.BeginInvoke(new Action(SaveList), DispatcherPriority.ContextIdle);  // async to avoid GUI locks

			#region Load files

			var filesToLoad = new List<string>();

			foreach (var arg in app.args)
			{
				// Arguments starting with '-' are options, and an empty argument names no file.
				// Only existing files are queued.
				if (arg.Length == 0 || arg[0] == '-')
					continue;

				if (!Func.FileExists(arg))
					continue;

				filesToLoad.Add(arg);
			}

			if (!filesToLoad.IsNullOrEmpty())
			{
				// Returns the number of files added; the list is shown and the count logged only
				// when that number is positive.
				var filesAdded = LoadFilesOrFolders(FilesOrFoldersToLoad.Dummy1, filesToLoad);

				if (filesAdded > 0)
				{
					ShowFileList();

					// inform user

					log.Log(string.Format("Loaded {0} file(s) from the command line arguments.", filesAdded));
				}
			}

			#endregion Load files

			log.Log("Application ready.");
		}

		/// <summary>
		/// Only WM_SYSCOMMAND is handled, and the return value is always zero. Setting handled
		/// stops default processing of the matched commands.
		/// </summary>
		IntPtr WihProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
		{
			if (msg == WM_SYSCOMMAND)
			{
				switch ((int)wParam)
				{
					case EditIniFileCommandId:
						WindowCommands.EditIniFile_Command.Execute(null, null);
						handled = true;
						break;

					case ViewLogCommandId:
						WindowCommands.ViewLog_Command.Execute(null, null);
						handled = true;
						break;

					case PrinterInfoCommandId:
						{
							var dlg = new PrinterInfoDialog
							{
								Owner = this
							};

							dlg.ShowDialog();
						}

						handled = true;
						break;

					case SupportTicketCommandId:
						CreateSupportTicket(null, null);
						handled = true;
						break;

					// Instead of the default move, the cursor is placed over the top middle of the
					// window, for example at (400, 16) for an 800-wide window, converted to screen
					// coordinates. No move loop is started.
					case SC_MOVE:
						{
							var pt = this.PointToScreen(new Point(Width / 2, 16));
							NativeMethods.SetCursorPos((int)pt.X, (int)pt.Y);
						}

						handled = true;
						break;
				}
			}

			return IntPtr.Zero;
		}

		/// <summary>
		/// Polls at ApplicationIdle until printProcessor is no longer busy, then closes the window.
		/// Because the status stays Terminating, the second close passes both prompts in
		/// MainWindow_Closing.
		/// </summary>
		void ApplyStatusTerminating()
		{
			refreshTimer = new System.Windows.Threading.DispatcherTimer(
				TimeSpan.FromTicks(50),
				DispatcherPriority.ApplicationIdle,
				LoadFilesTimer_Tick,
				Application.Current.Dispatcher);
			refreshTimer.Start();
		}

		void LoadFilesTimer_Tick(object sender, EventArgs e)
		{
			if (!printProcessor.Busy)
			{
				refreshTimer.Stop();
				Close();
			}
			else
			{
				refreshTimer.Start();
			}
		}

		/// <summary>
		/// Runs in order: the remember-list question, the processing check, and only then cleanup,
		/// which starts with stopping the page activity.
		/// </summary>
		void MainWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// A close finished by the timer after a run (status Terminating) was asked already.
			if (askToRememberFileList && !files.IsEmpty() && PcStatus != GlobalStatus.Terminating)
			{
				var suppressFutureMsg = false;

				switch (StyledMessageBox.Show(
					T._("Remember the printing session?"),
					ref suppressFutureMsg,
					string.Format(T._("To continue the printing session next time {0} starts, remember the current file list. \n\nWarning: if you remember processing of huge amount of complex documents, it will be slow at the next start of {0}."), App.Name),
					T._("Question"),
					StyledMessageBox.ButtonKind.YesNoCancel,
					MessageBoxImage.Question))
				{
					case StyledMessageBox.Result.Yes:
						rememberFileList = true;
						askToRememberFileList = !suppressFutureMsg;    // use these parameters to avoid further questions in this application run
						break;

					case StyledMessageBox.Result.No:
						rememberFileList = false;
						askToRememberFileList = !suppressFutureMsg;    // use these parameters to avoid further questions in this application run
						break;

					case StyledMessageBox.Result.Cancel:
						e.Cancel = true;
						return;
				}
			}

			// Both answers cancel this close. Yes also sets Terminating, so the timer closes the
			// window once printing stops.
			if (PcStatus == GlobalStatus.Processing)
			{
				// user doesn't agree to abort?
				if (StyledMessageBox.Result.Yes != StyledMessageBox.Show(
							T._("Printing progress will be lost. Are you sure?"),
							T._("Question"),
							StyledMessageBox.ButtonKind.YesNo,
							MessageBoxImage.Question))
				{
					e.Cancel = true;
					return;
				}

				PcStatus = GlobalStatus.Terminating;
				e.Cancel = true;
				return;
			}

			// stop time-consuming activities

			FileEntry.StopPagesActivity();

			#region Settings_Cleanup

			// restore settings

			if (printProcessor.RememberPrinterNameAndSettings && !savedDevMode.IsNullOrEmpty())
			{
				string errorDetails;

				if (!PrinterWrapper.SetSettingsAsDefault(printProcessor.settings.PrinterName, savedDevMode, out errorDetails))
					log.Error("Could not restore default printer's settings:\n" + errorDetails + ExplainFailure);
			}

			// The saved list file is deleted only when the list is not empty; with an empty list
			// it is left in place.
			if (!rememberFileList && !files.IsEmpty())
				DeleteSavedList();

			SaveSettings();
			printProcessor.Cleanup();

			#endregion Settings_Cleanup

			log.Cleanup();
		}

		/// <summary>
		/// Logs a larger bold heading followed by the error, then cleans up. Any exception is
		/// swallowed, so the finally block always kills the process. Each start tag is paired with
		/// its end tag.
		/// </summary>
		internal void FatalError(string error)
		{
			try
			{
				log.SetFontSizeStartTag(2);
				log.SetFontWeightStartTag("bold");
				log.Warning(App.Name + " has encountered a problem.");
				log.SetFontWeightEndTag();
				log.SetFontSizeEndTag();
				log.Error(error);
				printProcessor.Cleanup();
				log.Cleanup();
			}
			catch { }
			finally
			{
				Process.GetCurrentProcess().Kill();
			}
		}

		void WebSite_Click(object sender, RoutedEventArgs e)
		{
			// Opens the link that App.GetOrderLink builds.
			var app = ((Application)System.Windows.Application.Current) as App;

			Process.Start(app.GetOrderLink("IpE1OrIpE1OrIpE1OrIpE1OrIpE1OrIpE1OrIpE1OrIpE1Or", ""));
		}

		#endregion Event handlers

		#region Properties

		/// <summary>
		/// Visible only when the list is empty and PcStatus differs from default(GlobalStatus), the
		/// enum's zero value.
		/// </summary>
		public Visibility DnDVisible
		{
			get { return (PcStatus != default(GlobalStatus) && files.Count <= 0) ? Visibility.Visible : Visibility.Collapsed; }
		}

		/// <summary>
		/// The main state property
		/// </summary>
		public GlobalStatus PcStatus
		{
			get { return globalStatus; }
			set
			{
				// Terminating is final: once it is set, every later assignment is ignored.
				if (globalStatus == GlobalStatus.Terminating)
					return;

				// Leaving Paused resets the taskbar progress to zero.
				if (globalStatus == GlobalStatus.Paused && value != GlobalStatus.Paused)
					TaskbarItemInfo.ProgressValue = 0;

				globalStatus = value;
				// Entering Terminating starts the close timer and raises no change notifications.
				if (globalStatus == GlobalStatus.Terminating)
				{
					this.ApplyStatusTerminating();
				}
				else
				{
					TaskbarItemInfo.ProgressState = (globalStatus == GlobalStatus.Paused) ? TaskbarItemProgressState.Paused : TaskbarItemProgressState.Normal;

					// No equality check is made, so re-assigning the same value still raises
					// these; the strings must match the bound property names.
					OnPropertyChanged("StartBtnText_ToolTip");
					OnPropertyChanged("SBInfo_Status");
					OnPropertyChanged("IsStartStopButtonEnabled");
					OnPropertyChanged("HeightOfActivity");
					OnPropertyChanged("IsUserActivityEnabled");
					OnPropertyChanged("DnDVisible");
					OnPropertyChanged("CanUpdateNonEmptyList");
					OnPropertyChanged("CanUpdateSelectedItems");
				}
			}
		}

		public bool IsUserActivityEnabled
		{
			get { return (PcStatus == GlobalStatus.Idle || PcStatus == GlobalStatus.Paused); }
		}

		public bool IsStartStopButtonEnabled
		{
			// Enabled in Idle only with files in the list, and always while processing or paused,
			// so that the run can be stopped.
			get { return (PcStatus == GlobalStatus.Idle && files.Count > 0 || PcStatus == GlobalStatus.Processing || PcStatus == GlobalStatus.Paused); }
		}

		public bool CanUpdateNonEmptyList
		{
			// These read FileList's items and selection, not files.
			get { return IsUserActivityEnabled && FileList.Items.Count > 0; }
		}

		public bool CanUpdateSelectedItems
		{
			get { return IsUserActivityEnabled && FileList.SelectedItems.Count > 0; }
		}

		/// <summary>
		/// Pumps UI events first, so a pending Cancel click is seen; Terminating also counts as
		/// cancelling.
		/// </summary>
		public bool IsCancelling()
		{
			DispatcherHelper.DoEvents();
			return PcStatus == GlobalStatus.Cancelling || PcStatus == GlobalStatus.Terminating;
		}

		public string CustomFileTypesFilter { get { return customFileTypesFilter; } set { customFileTypesFilter = value; } }

		public string StartStopBtnProperty { get { return startStopBtnProperty; } set { startStopBtnProperty = value; } }
		public string AddDocuments_Folder { get { return addDocumentsFolder; } set { addDocumentsFolder = value; } }
		public string AddFolders_Folder { get { return addFoldersFolder; } set { addFoldersFolder = value; } }
		public string LoadFileList_Folder { get { return loadFileListFolder; } set { loadFileListFolder = value; } }
		public string SaveFileList_Folder { get { return saveFileListFolder; } set { saveFileListFolder = value; } }

		internal enum LogSummary { Summary, SummaryWithoutPages, PerFolder }

		/// <summary>Texts of the log summary kinds, translated by LogSummaryToString.</summary>
		internal static class LogTags
		{
			internal const string summary = "Summary";
			internal const string summaryWithoutPages = "Summary without pages";
			internal const string summaryPerFolder = "Summary per folder";
		}

		public int GlobalCounterOk
		{
			get { return globalCounterOk; }
			set { globalCounterOk = value; }
		}

		#endregion Properties
	}
}
