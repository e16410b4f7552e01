/*
 * Main-window code that starts the app, hooks native window messages, handles closing and runs
 * several toolbar commands. The Loaded handler sets up the task processor and installs a message
 * hook on the window handle. It registers the window for single-instance use, adds custom
 * system-menu items, then queues CalculateModel to run at ContextIdle priority. A further startup
 * routine loads settings, opens the log, applies saved printer settings and processes command-line
 * arguments. The hook handles those menu IDs, file paths that another instance sends tagged with
 * SingleInstanceUID, and a registered message that brings the window to the front.
 */
#region Using directives

using Microsoft.Windows.Shell;
using PrintConductor.Common;
using PrintConductor.Consumers;
using PrintConductor.Visitors;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Runtime.Versioning;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media.Effects;
using System.Windows.Threading;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Controls.Converters;
using Utils.Localization;
#endregion

namespace PrintConductor.Messages
{
	#region Main window

	/// <summary>
	/// The program executable
	/// </summary>
	public partial class TaskMessage : Window, INotifyPropertyChanged
	{
		#region Constants

		/// <summary>
		/// Win32 message and flag values passed to the native calls below and compared inside the
		/// message hook.
		/// </summary>
		private const int WmCopyData = 0x004A;
		private const int WmSysCommand = 0x0112;
		private const int ScMove = 0xF010;
		private const int MfString = 0x0000;
		private const int MfByPosition = 0x0400;
		private const int MfSeparator = 0x0800;
		private const int SwpNoSize = 0x0001;
		private const int SwpNoMove = 0x0002;
		private const int HwndTopmost = -1;
		/// <summary>
		/// One value serves two purposes: it registers this window for single-instance detection
		/// and must equal dwData of an incoming WM_COPYDATA, or that data is ignored.
		/// </summary>
		private const int SingleInstanceUID = 1516993677;

		/// <summary>
		/// IDs given to AppendMenu for the custom system-menu items and matched again against
		/// wParam in the WM_SYSCOMMAND branch of CreateContainer; each must be distinct.
		/// </summary>
		private const int EditIniCommand = 1024;
		private const int ViewLogCommand = 1025;
		private const int PrinterInfoCommand = 1026;
		private const int AboutCommand = 1027;
		private const int OpenLogCommand = 1028;
		private const int ExportLogCommand = 1029;
		private const int FindCommand = 1030;
		private const int CheckUpdateCommand = 1032;

		#endregion

		#region Auxiliaries

		/// <summary>
		/// True in the Printing or EditIni state no matter what the list holds. In Preview it needs
		/// files: with list kind All, any file in FileList; otherwise at least one selected row.
		/// Example: Preview, kind not All, 5 files, none selected gives false.
		/// </summary>
		public bool IsStartStopButtonEnabled { get { return (ForgotWatcher() == StructModelVisitor.Preview && (m_Facade.issuerModel == HelperComparator.ListKind.All ? FileList.Count > 0 : FileList_view.SelectedItems.Count > 0)) || ForgotWatcher() == StructModelVisitor.Printing || ForgotWatcher() == StructModelVisitor.EditIni; } }

		/// <summary>
		/// Both list-action flags also require IsUserActivityEnabled.
		/// </summary>
		public bool CanUpdateNonEmptyList { get { return IsUserActivityEnabled && FileList_view.Items.Count > 0; } }
		public bool CanUpdateSelectedItems { get { return IsUserActivityEnabled && FileList_view.SelectedItems.Count > 0; } }

		/// <summary>
		/// Whether a preview is completed
		/// </summary>
		public bool CalcContainer()
		{
			Func.DoEvents(); // Process pending notifications before the check

			return ForgotWatcher() == StructModelVisitor.PreviewCompleted || ForgotWatcher() == StructModelVisitor.EditIniCompleted;
		}

		/// <summary>
		/// Whether the EditIni state is completed
		/// </summary>
		internal bool PushContainer()
		{
			return ForgotWatcher() == StructModelVisitor.EditIniCompleted;
		}

		/// <summary>
		/// A plain wrapper over the page field; its setter raises no PropertyChanged.
		/// </summary>
		public string StartStopBtnProperty
		{
			get { return page; }
			set { page = value; }
		}

		#endregion

		#region Event listeners

		/// <summary>
		/// This method is executed after the page is rendered for the first time
		/// </summary>
		private void DisableContainer(object sender, RoutedEventArgs e)
		{
			config.Info("MainWindow loaded");

			// TP initialization

			string s;
			// The task processor is set up first, and the logger and settings object are attached
			// to it only afterwards.
			m_Object.Setup("Print Conductor", config, out s);
			m_Object.appInfo.log = config;
			m_Object.EditOperSettings = mapping;
			config.Info("TP setup completed");

			// The hook needs a real window handle, which exists once the window has loaded.
			IntPtr hwnd = this.GetWindowHandle();
			var source = HwndSource.FromHwnd(hwnd);
			source.AddHook(new HwndSourceHook(CreateContainer));
			// Registering the UID on this handle lets a later launch find this window and send its
			// arguments to it.
			new Win32.SingleAppInstance_HWND(SingleInstanceUID).SetSingleInstanceUID(hwnd);
			RegisterComparator();

			// Append in the system menu

			IntPtr systemMenu = NativeMethods.GetSystemMenu(hwnd, false);
			// A leading separator sets the custom items apart from the standard system commands.
			NativeMethods.AppendMenu(systemMenu, MfSeparator, 0, string.Empty);
			// The tab splits each label from the shortcut text that the menu shows right-aligned.
			NativeMethods.AppendMenu(systemMenu, MfString, EditIniCommand, T._("Edit INI settings…\tCtrl+Alt+i"));
			NativeMethods.AppendMenu(systemMenu, MfString, FindCommand, T._("Find files in the list…\tCtrl+F"));
			NativeMethods.AppendMenu(systemMenu, MfString, ViewLogCommand, T._("View log…\tCtrl+Alt+L"));
			NativeMethods.AppendMenu(systemMenu, MfString, ExportLogCommand, T._("Export log files…"));
			NativeMethods.AppendMenu(systemMenu, MfString, OpenLogCommand, T._("Open log folder…"));
			NativeMethods.AppendMenu(systemMenu, MfString, PrinterInfoCommand, T._("Printer info…"));
			// A second separator groups update and About apart from the log and printer items.
			NativeMethods.AppendMenu(systemMenu, MfSeparator | MfByPosition, 0, null);
			NativeMethods.AppendMenu(systemMenu, MfString, CheckUpdateCommand, T._("Check for updates…"));
			NativeMethods.AppendMenu(systemMenu, MfString, AboutCommand, T._("About…"));

			// Continue the initialization when the window is idle

			Dispatcher.BeginInvoke(new Action(CalculateModel), DispatcherPriority.ContextIdle);
		}

		/// <summary>
		/// Continues startup. It restores panes and settings, opens the log, checks and configures
		/// the printer, subscribes to list changes, then reads command-line switches and paths.
		/// </summary>
		private void AssetContainer()
		{
			config.Info("Window shown");

			PostModel(40);

			// The copy count is read only when an ini is loaded and the Revert/Copies entry
			// exists; otherwise the current value stays.
			if (!m_Facade.m_ConsumerComparator.IsNullOrEmpty() &&
				m_Facade.m_ConsumerComparator.EntryExists("Revert", "Copies", -1))
			{
				m_Object.ps.copies = m_Facade.m_ConsumerComparator.GetInt("Revert", "Copies", 1, 0);
			}

			// Show various panes

			RegisterContainer(false);
			ComputeThread();

			config.Info("IniSettings loaded");

			// Log file is opened and is locked. Record the startup parameters in the main log file

			XmlLogger.Rec rec_ = config.NewRec_Details("PC.Startup").AddSublogXml(config.Path);
			// RemoveAtExit is raised only while the log file is being opened and is cleared right
			// after.
			config.RemoveAtExit = true;
			string res, p;
			if (!config.LogoutProperty(this, out res, out p))
			{
				// If the log can't be created, the user is told, and WriteContainer then records
				// the reason and kills the process, so startup goes no further.
				string extra = string.Format(T._("Can't create {0} log file.\nPlease, check write access for folder: \"{1}\"\n{2}\n\n"), "Print Conductor", LongPath.GetDirectoryName(p), res);
				RichMsgBox.Show(extra, T._("Alert"), RichMsgBox.ButtonKind.OK, MessageBoxImage.Error);
				WriteContainer(extra);
			}
			config.RemoveAtExit = false;

			// The startup record is written only after the log file has been opened.
			rec_.Write();

			// Check the printer's existence

			if (PrepareComparator(m_Object.ps.PrinterName) != RC.OK)
				Process.GetCurrentProcess().Kill();

			// With no stored printer name, the text now shown in the printer combo box is used.
			if (m_Object.ps.PrinterName.IsNullOrEmpty())
				m_Object.ps.PrinterName = SelectPrinter_cbx.Text;

			// Check the printer's settings initially copied from the user's default printer

			if (m_Object.RememberPrinterNameAndSettings &&
				!m_Object.ps.Devmode.IsNullOrEmpty())
			{
				// The printer's current devmode is stored under its name before QueryContainer
				// applies the saved one.
				_Ref[m_Object.ps.PrinterName] = PrinterWrapper.GetDevmode(m_Object.ps.PrinterName);

				if (QueryContainer(m_Object.ps.PrinterName, m_Object.ps.Devmode, out res))
				{
					// Output is redirected into this info record, so a warning is nested under it
					// until RestoreOutput.
					XmlLogger.Rec rec = config.RedirectOutputTo(config.NewRec_Info("Printer \"" + m_Object.ps.PrinterName + "\": the default settings are set successfully"));

					if (!res.IsNullOrEmpty())
						config.Warning("Some problems have been discovered:\n" + res);

					config.RestoreOutput(rec);
				}
				else
					config.Error("Printer \"" + m_Object.ps.PrinterName + "\": set PrinterSettingsAsDefault() failed\n" + res);
			}

			LogoutContainer();

			// After startup the state is forced to Preview.
			if (ForgotWatcher() != StructModelVisitor.Preview)
				PrintWatcher(StructModelVisitor.Preview);

			// Subscribe to list updates

			CountThread();
			((INotifyCollectionChanged)FileList_view.Items).CollectionChanged += new NotifyCollectionChangedEventHandler(InsertContainer);

			SortContainer();

			VisitContainer();

			NewComparator();
			CalculateThread();

			if (CancelContainer())
				Task.Run(new Func<bool>(CancelModel));

			// Handle parameters passed in the command line

			bool bStartPrintingImmediately = false;
			List<string> paths = new List<string>();
			// An argument starting with '-' is a switch and is compared case-sensitively with the
			// lowercase names; unknown switches and a bare "-" do nothing. Existing .ini files
			// with a Print section are applied as settings, other existing paths are queued for
			// loading, and paths that don't exist are dropped.
			foreach (string s in _Dispatcher.predicateComparator)
				if (s[0] == '-')
				{
					if (s.Length > 1)
						switch (s.Substring(1))
						{
							case "startprintingimmediately":
								bStartPrintingImmediately = true;
								break;

							case "closeafterprinting":
								m_Expression = true;
								break;
						}
				}
				else if (s.FileExists())
				{
					if (s.GetExtLower() == "ini")
					{
						var ini = IniFile.FromFile(s);
						if (ini != null && ini.SectionExists("Print"))
						{
							// Order matters: apply the ini text and save it, refresh the labels,
							// recreate the task processor with the new settings, then sync the
							// printer combo box.
							UpdateContainer(ini.ToString());
							mapping.Save();
							VisitContainer();
							CallContainer();
							SortComparator();
							SelectPrinter_cbx.Text = m_Object.ps.PrinterName;
						}
					}
					else
						paths.Add(s);
				}

			// Add the files and folders that were passed in the command line

			if (!paths.IsNullOrEmpty())
			{
				// MoveContainer returns how many files were added; the list is bound and logged
				// only when that count is above zero.
				int loaded = MoveContainer(HTMLToken.Files, paths, null, 0);
				if (loaded > 0)
				{
					InvokeContainer();
					config.Info(string.Format("Cmdline:Loaded {0} file(s) to the list\n", loaded));
				}
			}

			// Add the folders that were passed in the command line: LoadFoldersAtStart

			if (!m_Facade._ProxyComparator.IsNullOrEmpty() && !m_Facade._ProxyComparator[0].IsNullOrEmpty())
			{
				int iFilesLoaded = 0;
				foreach (string ss in m_Facade._ProxyComparator)
				{
					// Trailing slashes are trimmed and the remaining length is passed as the root
					// length. Example: "C:\Docs\" becomes "C:\Docs", length 7.
					string s1 = ss.Trim().TrimEnd(new char[] { '/', '\\' });
					iFilesLoaded += MoveContainer(HTMLToken.Folder, new ProxyModel<string>(s1), null, s1.Length);
				}

				if (iFilesLoaded > 0)
				{
					InvokeContainer();
					config.Info(string.Format("LoadFoldersAtStart:Loaded {0} file(s) to the list\n", iFilesLoaded));
				}
			}

			config.ExcludeProperty("Waiting for work", false);

			// Printing is started by raising a Click on the start button, and only when files were
			// actually loaded.
			if (bStartPrintingImmediately && !FileList.IsNullOrEmpty())
			{
				config.Warning("Printing starts immediately on the command line switch: \"StartPrintingImmediately\"");
				StartButton_btn.RaiseEvent(new RoutedEventArgs(System.Windows.Controls.Primitives.ButtonBase.ClickEvent));
			}
		}

		/// <summary>
		/// Runs worker.CustomizeList on the thread pool and waits in 10 ms slices while pumping
		/// window messages, so the UI keeps repainting. A busy indicator appears once more than 3
		/// seconds have passed. Returns the worker's success flag and puts its problem text in
		/// problems.
		/// </summary>
		private bool QueryContainer(string printerName, byte[] devmode, out string problems)
		{
			MockContainerDic worker = new MockContainerDic();
			worker.m_RoleWatcher = printerName;
			worker.m_RecordWatcher = devmode;
			problems = null; worker.m_StateWatcher = false;
			worker._HelperWatcher = null;

			Task task = Task.Run(new Action(worker.CustomizeList));

			bool busyShown = false;
			long startTicks = DateTime.Now.Ticks;

			while (!task.Wait(10))
			{
				// DateTime ticks are 100 ns units, so the difference turned into a TimeSpan gives
				// elapsed seconds.
				double elapsedSeconds = new TimeSpan(DateTime.Now.Ticks - startTicks).TotalSeconds;
				if (!busyShown && elapsedSeconds > 3)
				{
					busyShown = true;
					BusyIndicator_prg.Show(T._(string.Format("Setting up the \"{0}\" printer.\nPlease wait…", worker.m_RoleWatcher)));

					Func.DoEvents();
				}

				Win32.AppProcessMessages();
			}

			// Hide is called whether or not the indicator was ever shown.
			BusyIndicator_prg.Hide();

			problems = worker._HelperWatcher;

			return worker.m_StateWatcher;
		}

		private void InsertContainer(object sender, NotifyCollectionChangedEventArgs e)
		{
			switch (e.Action)
			{
				case NotifyCollectionChangedAction.Add:
					IList nis = e.NewItems;
					// When the number of added items equals the total count, the list was empty
					// before. Example: 3 files added to an empty list gives 3 == 3.
					if (nis != null && nis.Count == FileList_view.Items.Count)
					{
						CustomizeContainer(); // The first item added
					}
					break;

				case NotifyCollectionChangedAction.Reset:
				case NotifyCollectionChangedAction.Remove:
					// Reset and Remove leave an empty list only once its last item is gone; only
					// then is the preview cleared.
					if (FileList_view.Items.Count == 0)
						ResolveContainer(); // Visual representation cleared
					break;
			}
		}

		private void CustomizeContainer()
		{
			if (_Dispatcher.m_RoleComparator.stubComparator._CustomerModel)
				ShowPreviewPane();
		}

		private void ResolveContainer()
		{
			if (_Dispatcher.m_RoleComparator.stubComparator._CustomerModel)
				PostComparator();
		}

		/// <summary>
		/// Process several additional keys and files dropped from Windows Explorer
		/// </summary>
		/// <param name="hwnd"></param>
		/// <param name="msg"></param>
		/// <param name="wParam"></param>
		/// <param name="lParam"></param>
		/// <param name="handled"></param>
		/// <returns></returns>
		private IntPtr CreateContainer(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
		{
			// A fresh helper is made for each message but is only used in the WM_COPYDATA branch.
			var currency = new QueueContainerDic();
			currency.instanceWatcher = this;

			switch (msg)
			{
				case WmSysCommand: // System menu

					switch (wParam.ToInt32())
					{
						case ScMove:
							{
								// Moves the cursor to the window's top centre, 16 px down. Setting
								// handled keeps the default move processing from running.
								Point pt = PointToScreen(new Point(Width / 2, 16));
								NativeMethods.SetCursorPos((int)pt.X, (int)pt.Y);
								handled = true;
							}
							break;

						case AboutCommand:
							ListContainer(null, null);
							handled = true;
							break;

						case EditIniCommand:
							WindowCommands.EditIniFile_Command.Execute(null, null);
							handled = true;
							break;

						case ViewLogCommand:
							WindowCommands.ViewLog_Command.Execute(null, null);
							handled = true;
							break;

						case PrinterInfoCommand:
							new WorkerContainer
							{
								Owner = this
							}.ShowDialog();
							handled = true;
							break;

						case OpenLogCommand:
							Win32.ExploreFile(hwnd, config.Path);
							handled = true;
							break;

						case ExportLogCommand:
							// The dialog is owned by the application's main window, and the action
							// is logged only when it returns true.
							if (new Filter
							{
								Owner = Application.Current.MainWindow
							}.ShowDialog().GetValueOrDefault())
							{
								config.ExcludeProperty("\"Export log files\" button clicked");
							}
							handled = true;
							break;

						case FindCommand:
							WindowCommands.Find_Command.Execute(null, null);
							handled = true;
							break;

						case CheckUpdateCommand:
							CheckForUpdates(true);
							handled = true;
							break;
					}
					break;

				case WmCopyData: // A file is received
					try
					{
						// The payload is read as UTF-16, so cbData bytes give cbData / 2
						// characters; trailing NULs are trimmed. Example: 20 bytes gives 10 chars.
						// The string is copied before the work is queued at ContextIdle.
						NativeMethods.COPYDATASTRUCT cds = (NativeMethods.COPYDATASTRUCT)Marshal.PtrToStructure(lParam, typeof(NativeMethods.COPYDATASTRUCT));
						if (cds.dwData == (IntPtr)SingleInstanceUID)
						{
							currency.m_StatusWatcher = Marshal.PtrToStringUni(cds.lpData, cds.cbData / 2).Trim('\0');
							Dispatcher.BeginInvoke(new Action(currency.ResolveList), DispatcherPriority.ContextIdle);
						}
					}
					catch { }

					// Marked handled even when decoding threw or the UID didn't match.
					handled = true;
					break;

				default:
					// A registered message sent by another launch: restore the window if
					// minimized, raise it to the topmost band, then toggle Topmost so it comes
					// forward without staying on top. A hidden window is left as it is, but the
					// message still counts as handled.
					if (msg == (long)_Dispatcher.fieldComparator.MsgForRunningInstance)
					{
						if (Visibility == Visibility.Visible)
						{
							if (WindowState == WindowState.Minimized)
								WindowState = WindowState.Normal;

							NativeMethods.SetWindowPos(this.GetWindowHandle(), (IntPtr)HwndTopmost, 0, 0, 0, 0,
								SwpNoSize | SwpNoMove);

							Topmost = true;
							Topmost = false;
						}

						handled = true;
					}
					break;
			}

			return IntPtr.Zero;
		}

		private void PublishContainer()
		{
			// A 50-tick interval is 5 microseconds, so SetContainer runs at almost every
			// ApplicationIdle pass.
			m_Listener = new DispatcherTimer(System.TimeSpan.FromTicks(50), DispatcherPriority.ApplicationIdle, new EventHandler(SetContainer), Application.Current.Dispatcher);
			m_Listener.Start();
		}

		private void SetContainer(object sender, EventArgs e)
		{
			if (m_Object.Busy)
			{
				// While the processor is busy the timer is restarted; the window is closed on the
				// first tick after it becomes idle.
				m_Listener.Start();
				return;
			}

			m_Listener.Stop();

			Close(); // Force close
		}

		internal void CallContainer()
		{
			// Cleanup comes before Setup so tasks from the old settings can't outlive the new
			// processor.
			m_Object.Cleanup(); // All previously created tasks must be cancelled

			string s;
			m_Object.Setup("Print Conductor", config, out s);
		}

		private void DeleteContainer(object sender, CancelEventArgs e)
		{
			// Asks only when the ask flag is set and the list has files. Yes or No sets whether
			// the list is saved, and ticking "remember" clears the ask flag. Cancel stops the
			// close.
			if (m_Facade.attributeComparator && !FileList.IsEmpty())
			{
				bool b = false;
				switch (RichMsgBox.Show(T._("Remember my choice and do not show this dialog again"), ref b, string.Format(T._("Save current list of documents to be loaded again in the next session of {0}?"), "Print Conductor"), T._("Confirm"), RichMsgBox.ButtonKind.YesNoCancel, MessageBoxImage.Question))
				{
					case RichMsgBox.Result.No:
						m_Facade.mapperComparator = false;
						m_Facade.attributeComparator = !b;
						break;

					case RichMsgBox.Result.Yes:
						m_Facade.mapperComparator = true;
						m_Facade.attributeComparator = !b;
						break;

					case RichMsgBox.Result.Cancel:
						e.Cancel = true;
						return;
				}
			}

			if (ForgotWatcher() == StructModelVisitor.Printing) // Printing is in progress
			{
				if (RichMsgBox.Result.Yes !=
					RichMsgBox.Show(T._("Printing is in progress.\nAre you sure you want to close?"), T._("Confirm"),
						RichMsgBox.ButtonKind.YesNo, MessageBoxImage.Question))
				{
					e.Cancel = true;
					return;
				}

				// Even after the user confirms, this close is cancelled; only the state is changed
				// here.
				PrintWatcher(StructModelVisitor.EditIniCompleted);
				e.Cancel = true;
				return;
			}

			// We can close the current window

			PrintWatcher(StructModelVisitor.EditIniCompleted);
			AccountContainer.ExcludeException();

			if (m_Object.RestorePrinterPropertiesOnExit)
			{
				PatchModel();
			}

			// TestContainer runs only when the list isn't being kept and still holds files.
			if (!m_Facade.mapperComparator && !FileList.IsEmpty())
			{
				TestContainer();
			}

			// Teardown order: printing tasks, the preview instance, the log, then application
			// shutdown.
			LoginComparator();
			m_Object.Cleanup();

			// Cleanup the tpp instance used to preview files
			if (dic != null)
			{
				config.Info("Tpp instance for file-preview is closing");
				dic.Cleanup();
			}

			config.ConnectProperty();

			// Shutdown the application

			_Dispatcher.Shutdown();
		}

		/// <summary>
		/// Records the reason as an "Abnormal exit" entry, cleans up and closes the log. Any
		/// exception there is ignored, and the finally block kills the process, so this call never
		/// returns.
		/// </summary>
		internal void WriteContainer(string item)
		{
			try
			{
				config.RestoreOutput(null, "e");
				XmlLogger.Rec rec_ = config.NewRec("Abnormal exit", "f");
				rec_.Add(item, "e");
				rec_.Write();

				m_Object.Cleanup();
				config.ConnectProperty();
			}
			catch { }
			finally
			{
				Process.GetCurrentProcess().Kill();
			}
		}

		/// <summary>
		/// Handles a click on the activation label
		/// </summary>
		private void AwakeContainer(object sender, RoutedEventArgs e)
		{
			SortContainer();
		}

		/// <summary>
		/// Show/hide the registration and administrator labels
		/// </summary>
		internal void VisitContainer()
		{
			// A null result means the label wasn't found, for example after the window was closed,
			// so nothing is changed.
			var tb = (TextBlock)Func.FindChild(this, tb_ => ((TextBlockEx)tb_).Model == TextBlockEx.TextModel.OtherErrors);
			if (tb == null) // GUI was closed?
				return;

			var tbReg = (TextBlock)Func.FindChild(this, tb_ => ((TextBlockEx)tb_).Model == TextBlockEx.TextModel.RegistrationError);

			// m_ItemComparator set means the program is not registered, so the activation labels
			// are shown.
			if (m_Object.m_ItemComparator) // Not registered
			{
				if (tbReg != null)
					tbReg.Visibility = Visibility.Visible;

				tb.Visibility = Visibility.Visible;
				tb.Text = T._("Please Activate!");
				tb.Cursor = Cursors.Hand;
				tb.TextDecorations = TextDecorations.Underline;
				// Lets the label get mouse clicks even where it sits inside the window chrome.
				WindowChrome.SetIsHitTestVisibleInChrome(tb, true);
				// Removing before adding keeps repeated calls from attaching the handler more than
				// once.
				tb.MouseDown -= new MouseButtonEventHandler(AwakeContainer);
				tb.MouseDown += new MouseButtonEventHandler(AwakeContainer);
			}
			else
			{
				if (tbReg != null)
					tbReg.Visibility = Visibility.Collapsed;

				tb.Visibility = Visibility.Collapsed;
			}

			// Administrative privileges?

			if (Win32.IsRunAsAdmin())
			{
				// The admin label is only ever made visible here, never hidden.
				var tb1 = (TextBlock)Func.FindChild(this, tb_ => ((TextBlockEx)tb_).Model == TextBlockEx.TextModel.AdminRightsOn);
				if (tb1 != null)
					tb1.Visibility = Visibility.Visible;
			}
		}

		#endregion

		#region Toggle panes 

		/// <summary>
		/// Shows the additional pane chosen in the settings
		/// </summary>
		/// <param name="setspec"></param>
		internal void RegisterContainer(bool setspec)
		{
			// Picks the extra pane from the settings; setspec is used only for TwoLayers, and any
			// other value does nothing.
			switch (_Dispatcher.m_RoleComparator.m_PrototypeComparator)
			{
				case HelperComparator.SpecialAttr.None:
					NewContainer();
					break;

				case HelperComparator.SpecialAttr.History:
					PrepareContainer();
					break;

				case HelperComparator.SpecialAttr.TwoLayers:
					CalcComparator(setspec);
					break;
			}
		}

		internal void NewContainer()
		{
			AdditionalPane_spt.Visibility = Visibility.Collapsed;
			History_grd.Visibility = Visibility.Collapsed;
			QuickSettings_grd.Visibility = Visibility.Collapsed;
			// Auto height with MinHeight 0 lets the collapsed pane row shrink to nothing.
			AdditionalPane_row.Height = GridLength.Auto;
			AdditionalPane_row.MinHeight = 0;
		}

		internal void LoginContainer(bool isinfo)
		{
			if (isinfo)
			{
				ItemProgress_prg.Visibility = Visibility.Visible;
				ItemProgress_txt.Visibility = Visibility.Visible;
				return;
			}

			ItemProgress_prg.Visibility = Visibility.Collapsed;
			ItemProgress_txt.Visibility = Visibility.Collapsed;
		}

		private void RateContainer(string first)
		{
			TextBox_txt.Text = first;
			TextBox_pnl.Visibility = Visibility.Visible;
			TextBoxPnl_prg.IsIndeterminate = true;
		}

		private void CheckContainer()
		{
			TextBox_pnl.Visibility = Visibility.Hidden;
			TextBoxPnl_prg.IsIndeterminate = false;
		}
		#endregion

		#region Commands

		/// <summary>
		/// Reentrancy guard: while one command runs, m_Adapter makes further calls return at once.
		/// The finally block clears it even when the action throws or is null.
		/// </summary>
		private void StopContainer(Action<object, RoutedEventArgs> action, object sender, RoutedEventArgs e)
		{
			if (m_Adapter) return;

			try
			{
				m_Adapter = true;

				if (action == null) return;

				action(sender, e);
			}
			finally
			{
				m_Adapter = false;
			}
		}

		private void InstantiateContainer(object sender, ExecutedRoutedEventArgs e)
		{
			if (Clipboard.ContainsFileDropList())
			{
				var scIn = Clipboard.GetFileDropList();
				// Paths from the clipboard's file drop list are loaded like added files, and the
				// list is bound only if some were added.
				int loaded = MoveContainer(HTMLToken.Clipboard, new List<string>(scIn.Cast<string>()), null, 0);
				if (loaded > 0)
				{
					InvokeContainer();
					config.Info(string.Format("FilesFromClipboard:Loaded {0} file(s) to the list\n", loaded));
				}
			}
		}

		/// <summary>
		/// Existing file(s)
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void PopContainer(object sender, RoutedEventArgs e)
		{
			// Only toolbar calls, with a non-null sender, go through; the guard passes a null
			// sender on to OrderContainer.
			if (sender != null) // Toolbar button
				StopContainer(new Action<object, RoutedEventArgs>(OrderContainer), null, e);
		}

		private void OrderContainer(object sender, RoutedEventArgs e)
		{
			config.ExcludeProperty(m_Facade._BroadcasterComparator.IsNullOrEmpty() ? "Try to open \"Add Files\" dialog. No initial folder" :
				"Try to open \"Add Files\" dialog. Initial folder: \"" + m_Facade._BroadcasterComparator + "\"");

			// CheckFileExists is off, so names that don't exist can be returned; MoveContainer's
			// count tells how many were loaded.
			var dlg = new Microsoft.Win32.OpenFileDialog
			{
				Multiselect = true,
				Title = T._("Add Documents", "OpenFileDialog title"),
				Filter = AddComparator(),
				CheckFileExists = false,
			};

			if (m_Facade._BroadcasterComparator.FolderExists())
				dlg.InitialDirectory = m_Facade._BroadcasterComparator;

			if (dlg.ShowDialog() == false)
				return;

			config.ExcludeProperty(string.Format("\"Add Files\" button clicked. Try to load {0} file(s)", dlg.FileNames.Length));

			var paths = new List<string>();
			foreach (string s in dlg.FileNames)
			{
				// Each chosen name is turned into its long path form before loading; both forms
				// are traced.
				paths.Add(Win32.GetLongPathName(s));
				config.Trace("\"" + s + "\" -> \"" + paths.Last() + "\"");
			}

			// Update the initial folder path

			if (!paths.IsNullOrEmpty() && m_Facade._AnnotationComparator)
				m_Facade._BroadcasterComparator = LongPath.GetDirectoryName(paths[0]);

			int iFilesLoaded = MoveContainer(HTMLToken.Files, paths, null, 0);
			if (iFilesLoaded > 0)
			{
				InvokeContainer();
			}

			config.ExcludeProperty(string.Format("AddFiles: loaded {0} file(s) to the list", iFilesLoaded), true);
		}

		private void CollectContainer(object sender, RoutedEventArgs e)
		{
			if (sender != null) // Toolbar button
			{
				// The toolbar call re-enters itself through the guard with a null sender, and that
				// second call does the work.
				StopContainer(new Action<object, RoutedEventArgs>(CollectContainer), null, e);
				return;
			}

			config.ExcludeProperty(m_Facade.candidateComparator.IsNullOrEmpty() ? "Try to open \"Add Folder\" dialog. No initial folder" :
				"Try to open \"Add Folder\" dialog. Initial folder: \"" + m_Facade.candidateComparator + "\"");

			string fileTypes = _Dispatcher.m_RoleComparator.m_ModelModel;
			List<string> folders;
			// fileTypes goes in by ref; the dialog may change it, and the new value is saved back
			// below.
			bool selected = Win32.BrowseForFolderDialogWithMultiselect(this.GetWindowHandle(), out folders, AddComparator(), ref fileTypes,
				T._("File types to add:"), m_Facade.candidateComparator, T._("Add Folder"), T._("All files"),
				T._("Custom filter (e.g., Invoice*.pdf;*.docx):"));

			if (!selected || folders.IsNullOrEmpty())
				return;

			config.ExcludeProperty("\"Add Folder\" button clicked");

			// Update the initial folder path

			if (m_Facade._InfoComparator)
				m_Facade.candidateComparator = folders[0];

			_Dispatcher.m_RoleComparator.m_ModelModel = fileTypes;
			// Splits the filter on ';' and trims each part. Example: "*.pdf; *.docx" gives "*.pdf"
			// and "*.docx".
			List<string> masks = _Dispatcher.m_RoleComparator.m_ModelModel.Split(new char[] { ';' }).Select(m => m.Trim()).ToList();

			int rootLength = 0;
			try
			{
				// The root length is the length of the first folder's parent path and stays 0 if
				// that lookup throws. Example: "C:\Docs\Inv" has parent "C:\Docs", length 7.
				rootLength = LongPath.GetDirectoryName(folders[0]).Length;
			}
			catch { }

			int iFilesLoaded = MoveContainer(HTMLToken.Folder, folders, masks, rootLength);
			if (iFilesLoaded > 0)
			{
				InvokeContainer();
			}

			config.ExcludeProperty(string.Format("AddFolder: loaded {0} file(s) from {1} folder(s) to the list", iFilesLoaded, folders.Count), true);
		}

		private void InvokeContainer()
		{
			if (!FileList.IsNullOrEmpty())
			{
				// Rebinds the list, scrolls to the last item and returns the state to Preview, but
				// only when FileList is not empty.
				FileList_view.DataContext = this.FileList;
				FileList_view.ScrollIntoView(FileList_view.Items[FileList_view.Items.Count - 1]);

				PrintWatcher(StructModelVisitor.Preview);
			}
		}

		private void ListContainer(object sender, RoutedEventArgs e)
		{
			if (!IsUserActivityEnabled)
				return;

			new WriterMessage
			{
				Owner = this
			}.ShowDialog();
		}

		private void SetupContainer(object sender, RoutedEventArgs e)
		{
			// A failed authentication check marks the program unregistered before ManageContainer
			// runs.
			if (!activation.DefineAuthentication())
			{
				m_Object.m_ItemComparator = true;
			}

			ManageContainer(sender, e);
		}

		#endregion
	}

	#endregion
}
