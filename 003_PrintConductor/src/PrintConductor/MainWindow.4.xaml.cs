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
using IniParser;
using Utils;
using Utils.Localization;
using Utils.XamlThemes;
using PrintConductor;
using Utils.Archive;

namespace PrintConductor
{
	public partial class MainWindow : Window, INotifyPropertyChanged
	{
		const int WM_SYSCOMMAND = 0x0112;
		const int SC_MOVE = 0xF010;

		const int EditIniFileCommandId = 1024;
		const int ViewLogCommandId = 1025;
		const int PrinterInfoCommandId = 1026;
		const int SupportTicketCommandId = 1027;

		#region INotifyPropertyChanged

		public event PropertyChangedEventHandler PropertyChanged
		{
			add { ah += value; }
			remove { ah -= value; }
		}

		protected virtual void OnPropertyChanged(string propertyName)
		{
			if (ah != null)
				ah(this, new PropertyChangedEventArgs(propertyName));
		}

		#endregion

		internal string Macro(string path)
		{
			// Variables are expanded first, so an alternate separator inside a variable's value is
			// also replaced by App.Name.
			return Environment.ExpandEnvironmentVariables(path).Replace(LongPath.DirectorySeparatorCharAlt.ToString(), App.Name);
		}

		internal static string LogSummaryToString(LogSummary summaryForLog)
		{
			switch (summaryForLog)
			{
				case LogSummary.Summary: return T._(LogTags.summary);
				case LogSummary.SummaryWithoutPages: return T._(LogTags.summaryWithoutPages);
				case LogSummary.PerFolder: return T._(LogTags.summaryPerFolder);
			}

			// Values without a translation fall back to the enum name.
			return summaryForLog.ToString();
		}

		#region Loading files

		int LoadFilesOrFolders<TItem>(FilesOrFoldersToLoad kind, IEnumerable<TItem> items, List<string> includeFilesMask = null, int rootLength = 0)
		{
			var info = new LoadingFilesInfo();

			PcStatus = GlobalStatus.LoadingFiles;
			FileList.DataContext = null;

			var startTime = DateTime.Now;

			try
			{
				// Any TItem other than string must be a List<FileEntry_Exchange>. Otherwise the
				// cast yields null, the throw is swallowed below, and zero files are loaded.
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

						// Pause entries are added directly and bypass the masks and the duplicate
						// check.
						if (fee.listItemType == FileEntry.ListItemType.Pause)
						{
							FVoeIwkJFy.Add(FileEntry.GetPause());
							continue;
						}

						Entry arcEntry = null;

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

						// The index is -1 when the file was skipped, failed, or was a duplicate.
						if (index != -1)
						{
							var entry = FVoeIwkJFy[index];

							entry.RootLength = fee.root;

							// A stored page count of zero keeps the count computed for the new
							// entry.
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

			// The list is rebound even after an exception, so whatever was added before the
			// failure is shown.
			FileList.DataContext = FVoeIwkJFy;
			LoadFilesPanelVisible = Visibility.Collapsed;
			PcStatus = GlobalStatus.Idle;

			// Failures are reported after the rebound list has had a chance to render.
			if (info.total_Files != info.success_Files)
				Dispatcher.BeginInvoke(new Action(() => ReportLoadingFailures(info, startTime)), DispatcherPriority.ContextIdle);

			return info.success_Files;
		}

		/// <summary>
		/// Skip masks take priority over include masks. A null include list allows every file. An
		/// empty include list skips every file.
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

		ERetcode AddFile(string path, out AppId appId, out int index, in List<string> includeFilesMask, int rootLength, in Entry arcEntry, in FileEntry_Exchange fee)
		{
			appId = AppId.Unknown;
			index = -1;

			if (IsFileSkipped(path, in includeFilesMask))
				return ERetcode.rc_FileTypeDisabled;

			FileType fileType;
			ERetcode retcode;

			if (!ka5eCQJe5J.CanPrintFile(path, out fileType, out appId, out retcode))
				return retcode;

			FileEntry entry;

			try
			{
				if (arcEntry == null)
				{
					var fileInfo = new LongFileInfo(path);

					if (!fileInfo.Exists)
						return ERetcode.rc_FileNotFound;

					entry = new FileEntry(fileType, fileInfo, rootLength);

					// The delivery time is set only for Msg and Eml files, and only while its
					// column is visible. A restored entry takes it from the saved data. A new
					// entry reads the metadata only if the time is still DateTime.MinValue.
					if ((entry.docType == FileType.Msg || entry.docType == FileType.Eml) && IsMailDeliveryTimeVisible)
					{
						if (fee != null)
						{
							if (fee._mailDeliveryTime.HasValue)
								entry.mailDeliveryTime = fee._mailDeliveryTime.Value;
						}
						else if (entry.mailDeliveryTime == DateTime.MinValue)
						{
							LoadFilesPanelVisible = Visibility.Visible;

							List<string> fields = null;
							Dictionary<string, string> metadata;
							DateTime deliveryTime;

							// A return of zero means the metadata was read. The time is kept only
							// if a DeliveryTime field parses.
							if (ka5eCQJe5J.GetFileMetadata(path, in fields, "MailMetadata", out metadata) == 0
								&& metadata.ContainsKey("DeliveryTime")
								&& DateTime.TryParse(metadata["DeliveryTime"], out deliveryTime))
							{
								entry.mailDeliveryTime = deliveryTime;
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

			// With UniqueContent the list refuses duplicates, so an unchanged count means the file
			// was already present.
			var countBefore = FVoeIwkJFy.Count;
			FVoeIwkJFy.Add(entry);

			if (FVoeIwkJFy.UniqueContent && FVoeIwkJFy.Count == countBefore)
				return ERetcode.rc_FileAlreadyExists;

			// A newly added entry is always the last item.
			index = FVoeIwkJFy.Count - 1;
			return ERetcode.rc_Ok;
		}

		#endregion Loading files

		#region Event handlers

		void MainWindow_Loaded_Initial(object sender, RoutedEventArgs e)
		{
			#region Init

			ka5eCQJe5J.Setup(App.Name, lDWeVwmq68, false);

			var wih = this.GetWindowHandle();

			HwndSource.FromHwnd(wih).AddHook(new HwndSourceHook(WihProc));

			LoadSettings1();

			#endregion Init

			lDWeVwmq68.Setup();

			// add menu items

			var hMenu = NativeMethods.GetSystemMenu(wih, false);
			// Custom system menu ids must stay below 0xF000, the range used by SC_ commands.
			NativeMethods.AppendMenu(hMenu, (uint)NativeMethods.MenuFlags.MF_SEPARATOR, 0, "");
			NativeMethods.AppendMenu(hMenu, (uint)NativeMethods.MenuFlags.MF_STRING, (uint)EditIniFileCommandId, T._("Edit settings..."));
			NativeMethods.AppendMenu(hMenu, (uint)NativeMethods.MenuFlags.MF_STRING, (uint)ViewLogCommandId, T._("View Log..."));
			NativeMethods.AppendMenu(hMenu, (uint)NativeMethods.MenuFlags.MF_STRING, (uint)PrinterInfoCommandId, T._("Printer Info..."));
			NativeMethods.AppendMenu(hMenu, (uint)NativeMethods.MenuFlags.MF_STRING, (uint)SupportTicketCommandId, T._("Support Ticket"));

			UpdCaption1();

			Dispatcher.BeginInvoke(new Action(MainWindow_Loaded_Initial_Postponed), DispatcherPriority.ContextIdle);  // async calls to avoid GUI hangs
		}

		void MainWindowLoaded_LoadFilesAndOptions()
		{
			if (GetPrinterPortInfoCount(ka5eCQJe5J.settings.PrinterName) != 0)
				Process.GetCurrentProcess().Kill();

			// With no saved printer name, the printer shown in the selection box is used.
			if (ka5eCQJe5J.settings.PrinterName.IsNullOrEmpty())
				ka5eCQJe5J.settings.PrinterName = SelectPrinter_cbx.Text;

			if (ka5eCQJe5J.RememberPrinterNameAndSettings && !ka5eCQJe5J.settings.GetDevMode().IsNullOrEmpty())
			{
				// remember user's print settings at the time when application closed

				NTgeu3Cdww = PrinterWrapper.GetDevmode(ka5eCQJe5J.settings.PrinterName);

				string errorDetails;
				if (!PrinterWrapper.SetSettingsAsDefault(ka5eCQJe5J.settings.PrinterName, ka5eCQJe5J.settings.GetDevMode(), out errorDetails))
					lDWeVwmq68.Error("Could not set default printer's settings:\n" + errorDetails + ExplainFailure);
			}

			if (PcStatus != GlobalStatus.Idle)
				PcStatus = GlobalStatus.Idle;

			RemoveFinishedFiles();

			UpdCaption3();
			LoadSettings2();

			if (CreateSessionOnStartup())
				Application.Current.Dispatcher.BeginInvoke(new Action(SaveList), DispatcherPriority.ContextIdle);  // async to avoid GUI locks

			#region Load files

			var filesToLoad = new List<string>();

			foreach (var arg in TaDee8FZ8h.cmdLine)
			{
				// Arguments starting with '-' are options. Only existing files are queued.
				if (arg[0] == '-')
					continue;

				if (!Func.FileExists(arg))
					continue;

				filesToLoad.Add(arg);
			}

			if (!filesToLoad.IsNullOrEmpty())
			{
				var filesAdded = LoadFilesOrFolders(FilesOrFoldersToLoad.Dummy1, filesToLoad);

				if (filesAdded > 0)
				{
					EditOptions();

					// inform user

					lDWeVwmq68.Log(string.Format("Loaded {0} file(s) from the command line arguments.", filesAdded));
				}
			}

			#endregion Load files

			lDWeVwmq68.Log("Application ready.");
		}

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

					// Handling SC_MOVE here stops the system move. The cursor is only placed over
					// the caption, 16 units down at half the width.
					case SC_MOVE:
						{
							var pt = this.PointToScreen(new Point(Width / 2, 16));
							NativeMethods.SetCursorPos((int)pt.X, (int)pt.Y);
						}

						handled = true;
						break;
				}
			}

			// Messages not handled here keep handled false and pass on to WPF.
			return IntPtr.Zero;
		}

		void ApplyStatusTerminating()
		{
			B6WeOGg8Rf = new System.Windows.Threading.DispatcherTimer(
				TimeSpan.FromTicks(50),
				DispatcherPriority.ApplicationIdle,
				LoadFilesTimer_Tick,
				Application.Current.Dispatcher);
			B6WeOGg8Rf.Start();
		}

		/// <summary>
		/// Closes the window only after the worker is no longer busy; until then the timer is
		/// restarted and polls again. The second Close passes through Closing with status
		/// Terminating, so it reaches the cleanup.
		/// </summary>
		void LoadFilesTimer_Tick(object sender, EventArgs e)
		{
			if (!ka5eCQJe5J.Busy)
			{
				B6WeOGg8Rf.Stop();
				Close();
			}
			else
			{
				B6WeOGg8Rf.Start();
			}
		}

		void MainWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			if (MfYe9YxuoY && !FVoeIwkJFy.IsEmpty())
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
						GZSej9IMLB = true;
						// Ticking the suppress box keeps this answer and skips the question for
						// the rest of this run.
						MfYe9YxuoY = !suppressFutureMsg;    // use these parameters to avoid further questions in this application run
						break;

					case StyledMessageBox.Result.No:
						GZSej9IMLB = false;
						MfYe9YxuoY = !suppressFutureMsg;    // use these parameters to avoid further questions in this application run
						break;

					case StyledMessageBox.Result.Cancel:
						e.Cancel = true;
						return;
				}
			}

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

				// Closing is cancelled here and finished later by the timer, after the current
				// work stops.
				PcStatus = GlobalStatus.Terminating;
				e.Cancel = true;
				return;
			}

			// stop time-consuming activities

			FileEntry.StopPagesActivity();

			#region Settings_Cleanup

			// restore settings

			if (ka5eCQJe5J.RememberPrinterNameAndSettings && !NTgeu3Cdww.IsNullOrEmpty())
			{
				string errorDetails;

				// Puts back the device mode captured at startup. This runs only if one was
				// captured.
				if (!PrinterWrapper.SetSettingsAsDefault(ka5eCQJe5J.settings.PrinterName, NTgeu3Cdww, out errorDetails))
					lDWeVwmq68.Error("Could not restore default printer's settings:\n" + errorDetails + ExplainFailure);
			}

			// The saved list is deleted only when the user chose not to remember it and the list
			// is not empty.
			if (!GZSej9IMLB && !FVoeIwkJFy.IsEmpty())
				DeleteSavedList();

			// The log is cleaned up last so that errors from the steps above can still be written.
			SaveSettings();
			ka5eCQJe5J.Cleanup();

			#endregion Settings_Cleanup

			lDWeVwmq68.Cleanup();
		}

		internal void FatalError(string error)
		{
			try
			{
				lDWeVwmq68.SetFontSizeStartTag(2);
				lDWeVwmq68.SetFontWeightStartTag("bold");
				lDWeVwmq68.Warning(App.Name + " has encountered a problem.");
				lDWeVwmq68.SetFontWeightEndTag();
				lDWeVwmq68.SetFontSizeEndTag();
				lDWeVwmq68.Error(error);
				ka5eCQJe5J.Cleanup();
				lDWeVwmq68.Cleanup();
			}
			catch { }
			finally
			{
				// The process is killed even if logging or cleanup throws.
				Process.GetCurrentProcess().Kill();
			}
		}

		void WebSite_Click(object sender, RoutedEventArgs e)
		{
			var app = ((Application)System.Windows.Application.Current) as App;

			Process.Start(app.GetOrderLink("IpE1OrIpE1OrIpE1OrIpE1OrIpE1OrIpE1OrIpE1OrIpE1Or", ""));
		}

		#endregion Event handlers

		#region Properties

		public Visibility DnDVisible
		{
			// The drop hint shows only when the list is empty and the status is not the enum's
			// default value.
			get { return (PcStatus != default(GlobalStatus) && FVoeIwkJFy.Count <= 0) ? Visibility.Visible : Visibility.Collapsed; }
		}

		/// <summary>
		/// The main state property
		/// </summary>
		public GlobalStatus PcStatus
		{
			get { return JLsexbc1WO; }
			set
			{
				// Once the status is Terminating it never changes again, so a close in progress
				// cannot be undone by later status updates.
				if (JLsexbc1WO == GlobalStatus.Terminating)
					return;

				// Leaving Paused for any other state resets the taskbar progress to zero.
				if (JLsexbc1WO == GlobalStatus.Paused && value != GlobalStatus.Paused)
					EeNe5jmVTL.ProgressValue = 0;

				JLsexbc1WO = value;
				// Terminating only starts the close-polling timer. The taskbar state and bound
				// property notifications are left as they were.
				if (JLsexbc1WO == GlobalStatus.Terminating)
				{
					this.ApplyStatusTerminating();
				}
				else
				{
					EeNe5jmVTL.ProgressState = (JLsexbc1WO == GlobalStatus.Paused) ? TaskbarItemProgressState.Paused : TaskbarItemProgressState.Normal;

					OnPropertyChanged("StartStopButtonContent");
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
			// && binds tighter than ||: enabled when Idle with a non-empty list, or when
			// Processing or Paused.
			get { return (PcStatus == GlobalStatus.Idle && FVoeIwkJFy.Count > 0 || PcStatus == GlobalStatus.Processing || PcStatus == GlobalStatus.Paused); }
		}

		public bool CanUpdateNonEmptyList
		{
			get { return IsUserActivityEnabled && FileList.Items.Count > 0; }
		}

		public bool CanUpdateSelectedItems
		{
			get { return IsUserActivityEnabled && FileList.SelectedItems.Count > 0; }
		}

		public bool IsCancelling()
		{
			// Pumps pending messages so that a cancel click made during a long loop is seen.
			Func.DoEvents();
			return PcStatus == GlobalStatus.Cancelling || PcStatus == GlobalStatus.Terminating;
		}

		public string CustomFileTypesFilter { get { return QJ3eQyrkL7; } set { QJ3eQyrkL7 = value; } }

		public string StartStopBtnProperty { get { return Uj6eKkjNMb; } set { Uj6eKkjNMb = value; } }
		public string AddDocuments_Folder { get { return oU5eoKtbQX; } set { oU5eoKtbQX = value; } }
		public string AddFolders_Folder { get { return XBxeLmfApu; } set { XBxeLmfApu = value; } }
		public string LoadFileList_Folder { get { return oUpeifRx29; } set { oUpeifRx29 = value; } }
		public string SaveFileList_Folder { get { return qd3enwfBQS; } set { qd3enwfBQS = value; } }

		internal enum LogSummary { Summary, SummaryWithoutPages, PerFolder }

		public int GlobalCounterOk
		{
			get { return GTTev96njq; }
			set { GTTev96njq = value; }
		}

		#endregion Properties
	}
}
