/*
 * Handles the main window's life cycle: loading, first showing, native window messages, closing
 * and the start of a print run. AwakeWrapper runs on load. It sets up the task processor, installs
 * FillWrapper as a message hook, registers the single-instance tag and extends the system menu.
 * RunWrapper then restores printer settings, applies command-line switches and files, loads
 * startup folders, and can start printing at once. The add-file, add-folder and paste handlers all
 * feed CalculateWrapper and refresh the list through CheckWrapper. ReadWrapper moves the shared
 * status through Locked, Validating and Unauthorized while the print work runs on a worker thread.
 */
using Microsoft.Win32;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Interop;
using System.Xml.Linq;
using PrintConductor.Common;
using PrintConductor.Definitions;
using PrintConductor.Records;
using PrintConductor.Schemes;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;
using Utils.Localization;
using MsgBox = Utils.Controls.RichMsgBox;

namespace PrintConductor.Structs {
  /// <summary>
  /// Interaction logic for MainWindow.xaml
  /// </summary>
  public partial class Advisor {
    /// <summary>
    /// FillWrapper compares this tag with COPYDATASTRUCT.dwData, and AwakeWrapper registers it for
    /// this window, so only copy-data messages carrying the same tag are treated as file-open
    /// requests from another instance.
    /// </summary>
    private const uint SingleInstanceUID = 0x5A6B7C8D;

    /// <summary>
    /// Command ids appended to the system menu in AwakeWrapper. FillWrapper matches the
    /// WM_SYSCOMMAND wParam against them, so they must stay distinct from each other and from the
    /// 0xF010 move case handled there.
    /// </summary>
    private enum SysMenuCommand {
      EditIni = 1024,
      ViewLog = 1025,
      PrinterInfo = 1026,
      About = 1027,
      OpenLogFolder = 1028,
      ExportLogs = 1029,
      Find = 1030,
      CheckForUpdates = 1032
    }

    /// <summary>
    /// Gets whether the user activity controls are enabled
    /// </summary>
    public bool IsUserActivityEnabled { get { return ConcatStatus() == FilterStrategySerializer.Unauthorized || ConcatStatus() == FilterStrategySerializer.StopPrinting; } }

    /// <summary>
    /// Gets whether the Start / Stop printing buttons are enabled
    /// </summary>
    public bool IsStartStopButtonEnabled { get { return ConcatStatus() == FilterStrategySerializer.Unauthorized && (creator.modelImporter == 0 ? FileList.Count > 0 : FileList_view.SelectedItems.Count > 0) || ConcatStatus() == FilterStrategySerializer.Authorized || ConcatStatus() == FilterStrategySerializer.StopPrinting; } }
    /// <summary>
    /// True only when user activity is allowed and the list shows at least one item, so an empty
    /// list disables list-wide commands even when idle.
    /// </summary>
    public bool CanUpdateNonEmptyList { get { return IsUserActivityEnabled && FileList_view.Items.Count > 0; } }
    /// <summary>
    /// Same rule as the line above, but it needs a non-empty selection rather than a non-empty
    /// list.
    /// </summary>
    public bool CanUpdateSelectedItems { get { return IsUserActivityEnabled && FileList_view.SelectedItems.Count > 0; } }

    /// <summary>
    /// Pumps pending UI work first so queued status changes are applied, then reports whether the
    /// status is Locked or Validating.
    /// </summary>
    public bool SetWrapper() {
      Func.DoEvents();
      return ConcatStatus() == FilterStrategySerializer.Locked || ConcatStatus() == FilterStrategySerializer.Validating;
    }

    internal bool IncludeWrapper() {
      return ConcatStatus() == FilterStrategySerializer.Validating;
    }

    public string StartStopBtnProperty { get { return _Dispatcher; } set { _Dispatcher = value; } }

    /// <summary>
    /// Main window initialization
    /// </summary>
    private void AwakeWrapper(object sender, RoutedEventArgs e) {
      m_Utils.Info("MainWindow loaded");

      // The text that Setup returns through event2 is not used here.
      string	event2;
      m_Event.Setup("Print Conductor", m_Utils, out event2);
      m_Event.appInfo.log = m_Utils;
      m_Event.EditOperSettings	= broadcaster;
      m_Utils.Info("TP setup completed");

      // The native handle exists once the window is loaded, so the hook, the single-instance
      // registration and the system menu are all set up in this handler.
      IntPtr hwnd	= this.GetWindowHandle();
      HwndSource source	= HwndSource.FromHwnd(hwnd);
      // From here on, every window message passes through FillWrapper before WPF processes it.
      source.AddHook(new HwndSourceHook(FillWrapper));

      // Associates the window handle with SingleInstanceUID, the same tag that FillWrapper checks
      // on incoming copy-data messages.
      Win32.SingleAppInstance_HWND sai = new Win32.SingleAppInstance_HWND(SingleInstanceUID);
      sai.SetSingleInstanceUID(hwnd);

      ResolveStrategy();

      IntPtr sysmenu	= NativeMethods.GetSystemMenu(hwnd, false);
      // A separator keeps the custom commands apart from the standard system menu items.
      NativeMethods.AppendMenu(sysmenu, 0x0800 /*MF_SEPARATOR*/, 0, "");
      NativeMethods.AppendMenu(sysmenu, 0, (int)SysMenuCommand.EditIni, "Edit INI settings…\tCtrl+Alt+i".T());
      NativeMethods.AppendMenu(sysmenu, 0, (int)SysMenuCommand.Find, "Find files in the list…\tCtrl+F".T());
      NativeMethods.AppendMenu(sysmenu, 0, (int)SysMenuCommand.ViewLog, "View log…\tCtrl+Alt+L".T());
      NativeMethods.AppendMenu(sysmenu, 0, (int)SysMenuCommand.ExportLogs, "Export log files…".T());
      NativeMethods.AppendMenu(sysmenu, 0, (int)SysMenuCommand.OpenLogFolder, "Open log folder…".T());
      NativeMethods.AppendMenu(sysmenu, 0, (int)SysMenuCommand.PrinterInfo, "Printer info…".T());
      // A second separator splits the log and printer items from the update and About items.
      NativeMethods.AppendMenu(sysmenu, 0x0800 | 0x0400 /*MF_SEPARATOR | MF_BYPOSITION*/, 0, null);
      NativeMethods.AppendMenu(sysmenu, 0, (int)SysMenuCommand.CheckForUpdates, "Check for updates…".T());
      NativeMethods.AppendMenu(sysmenu, 0, (int)SysMenuCommand.About, "About…".T());

      // Deferred to ContextIdle so EnableImporter runs only after the dispatcher has finished its
      // higher-priority pending work.
      Dispatcher.BeginInvoke(new Action(EnableImporter), System.Windows.Threading.DispatcherPriority.ContextIdle);
    } // Awake()

    /// <summary>
    /// Startup sequence after the window is first shown: settings, log file, printer defaults, list
    /// state, command line, startup folders, then optional auto-print.
    /// </summary>
    private void RunWrapper() {
      m_Utils.Info("Window shown");
      CustomizeImporter(40);
      // The copy count is read back only when a Revert section with a Copies entry exists;
      // otherwise m_Event.ps.copies keeps its current value.
      if (!creator._PrinterStrategy.IsNullOrEmpty() && creator._PrinterStrategy.EntryExists("Revert", "Copies", -1)) {
        m_Event.ps.copies = creator._PrinterStrategy.GetInt("Revert", "Copies", 1);
      }
      PublishWrapper(false);
      DestroyMapping();
      m_Utils.Info("IniSettings loaded");

      // The startup record is created before ResetInstance and written after it, with RemoveAtExit
      // raised only for the span of that call.
      XmlLogger.Rec rec = m_Utils.NewRec_Details("PC.Startup").AddSublogXml(m_Utils.Path);
      m_Utils.RemoveAtExit = true;
      string file_name, log_dir;
      // If the log file can't be created, the user is told and CalcWrapper ends the process, so
      // nothing below runs without a log.
      if(!m_Utils.ResetInstance(this, out file_name, out log_dir)) {
        string message = string.Format(T._("Can't create {0} log file.\nPlease, check write access for folder: \"{1}\"\n{2}\n\n"), "Print Conductor", LongPath.GetDirectoryName(log_dir), file_name);
        MsgBox.Show(message, T._("Alert"), MsgBox.ButtonKind.Ok, MessageBoxImage.Error);
        CalcWrapper(message);
      }
      m_Utils.RemoveAtExit = false;
      rec.Write();

      // Any result other than the default RC value kills the process at once, skipping the normal
      // close path.
      if (SetupStrategy(m_Event.ps.PrinterName) != default(RC)) {
        Process.GetCurrentProcess().Kill();
      }

      if (m_Event.ps.PrinterName.IsNullOrEmpty()) {
        m_Event.ps.PrinterName = SelectPrinter_cbx.Text;
      }

      // With remembered settings, the printer's current devmode is first stored in m_Page under
      // its name. The saved devmode is then applied, and CloneWrapper blocks until that is done.
      if (m_Event.RememberPrinterNameAndSettings && !m_Event.ps.Devmode.IsNullOrEmpty()) {
        m_Page[m_Event.ps.PrinterName] = PrinterWrapper.GetDevmode(m_Event.ps.PrinterName);
        string warning;
        if (CloneWrapper(m_Event.ps.PrinterName, m_Event.ps.Devmode, out warning)) {
          XmlLogger.Rec recsetprndef = m_Utils.RedirectOutputTo(m_Utils.NewRec_Info("Printer \"" + m_Event.ps.PrinterName + "\": the default settings are set successfully"));
          if (!warning.IsNullOrEmpty()) {
            m_Utils.Warning("Some problems have been discovered:\n" + warning);
          }
          m_Utils.RestoreOutput(recsetprndef);
        } else {
          m_Utils.Error("Printer \"" + m_Event.ps.PrinterName + "\": set PrinterSettingsAsDefault() failed\n" + warning);
        }
      }

      ListWrapper();
      // Status is forced back to Unauthorized, the state in which IsUserActivityEnabled is true.
      if (ConcatStatus() != FilterStrategySerializer.Unauthorized)
        SetupStatus(FilterStrategySerializer.Unauthorized);
      RevertMapping();

      ((INotifyCollectionChanged)FileList_view.Items).CollectionChanged += FlushWrapper;

      EnableWrapper();

      NewWrapper();

      RegisterStrategy();

      QueryMapping();

      // ConnectImporter runs on a thread-pool thread and is not awaited, so startup continues at
      // once.
      if (InsertWrapper())
        Task.Run<bool>(ConnectImporter);

      // Arguments are scanned in order. One starting with '-' is a switch, matched
      // case-sensitively after the dash; a bare '-' and unknown names are ignored. Any other
      // argument is used only if it names an existing file. For example, '-closeafterprinting
      // a.ini b.pdf' sets m_Ref, applies a.ini if it has a Print section, and queues b.pdf.
      bool startprintingimmediately = false;
      List<string> files = new List<string>();
      foreach (string t in m_Iterator.getterStrategy) {
        if (t[0] == '-') {
          if (t.Length > 1) {
            switch (t.Substring(1)) {
              case "startprintingimmediately":
                startprintingimmediately = true;
                break;
              case "closeafterprinting":
                m_Ref = true;
                break;
              default:
                break;
            }
          }
        } else if (t.FileExists()) {
          // An INI file with a Print section replaces the current settings, which are then saved,
          // and StartWrapper rebuilds the task processor. An INI file without that section is
          // neither applied nor queued.
          if (t.GetExtLower() == "ini") {
            IniFile ini_preormatted_list = IniFile.FromFile(t);
            if (ini_preormatted_list != null && ini_preormatted_list.SectionExists("Print")) {
              QueryWrapper(ini_preormatted_list.ToString());
              broadcaster.Save();
              NewWrapper();
              StartWrapper();
              EnableStrategy();
              SelectPrinter_cbx.Text = m_Event.ps.PrinterName;
            }
          } else {
            files.Add(t);
          }
        }
      }

      // All queued files go to CalculateWrapper in one call, and the list is scrolled and
      // refreshed only when at least one file was accepted.
      if (!files.IsNullOrEmpty()) {
        int count = CalculateWrapper<string>(CompatSettingNameValues.FilesAsFiles, files, null, 0);
        if (count > 0) {
          CheckWrapper();
          m_Utils.Info(string.Format("Cmdline:Loaded {0} file(s) to the list\n", count));
        }
      }

      // Startup folders are loaded only when the first entry is non-empty. Each entry is trimmed
      // and loses its trailing slashes, and its length is passed on, so C:\Docs\ becomes C:\Docs
      // with length 7.
      if (!creator.m_ProcessStrategy.IsNullOrEmpty() && !creator.m_ProcessStrategy[0].IsNullOrEmpty()) {
        int count = 0;
        foreach (string t in creator.m_ProcessStrategy) {
          string folder = t.Trim().TrimEnd('/', '\\');
          count += CalculateWrapper<string>(CompatSettingNameValues.FilesFromFolder, new ProcessImporter<string>(folder), null, folder.Length);
        }
        if (count > 0) {
          CheckWrapper();
          m_Utils.Info(string.Format("LoadFoldersAtStart:Loaded {0} file(s) to the list\n", count));
        }
      }

      m_Utils.AwakeInstance("Waiting for work");

      // Auto-start comes last, after command-line files and startup folders are listed. It raises
      // the Start button's Click event so the normal print path runs, and it has no effect when
      // the list is empty.
      if (startprintingimmediately && !FileList.IsNullOrEmpty()) {
        m_Utils.Warning("Printing starts immediately on the command line switch: \"StartPrintingImmediately\"");
        StartButton_btn.RaiseEvent(new RoutedEventArgs(ButtonBase.ClickEvent));
      }
    } // Run()

    /// <summary>
    /// Runs CollectAuthentication on a worker thread and polls it every 10 ms, pumping messages so
    /// the window stays responsive. The busy indicator appears once, and only if the wait passes 3
    /// seconds, so quick calls show nothing. The warning text and success flag are read back from
    /// the WriterStatus fields the worker filled.
    /// </summary>
    private bool CloneWrapper(string asset, byte[] map, out string filter) {
      WriterStatus add = new WriterStatus {
        comparatorStatus = asset, initializerStatus = map, m_DefinitionStatus = false, serializerStatus = null
      };
      var t = Task.Run(add.CollectAuthentication);
      long tk = DateTime.Now.Ticks;
      bool shown = false;
      while(!t.Wait(10)) {
        double dt = TimeSpan.FromTicks(DateTime.Now.Ticks - tk).TotalSeconds;
        if(!shown && dt > 3.0) {
          shown = true;
          BusyIndicator_prg.Show(string.Format("Setting up the \"{0}\" printer.\nPlease wait…".T(), add.comparatorStatus));
          Func.DoEvents();
        }
        Win32.AppProcessMessages();
      }
      BusyIndicator_prg.Hide();
      filter = add.serializerStatus;
      return add.m_DefinitionStatus;
    } // CloneFrom()

    private void FlushWrapper(object sender, NotifyCollectionChangedEventArgs e) {
      switch (e.Action) {
        case NotifyCollectionChangedAction.Add : {
          IList i = e.NewItems;
          // An add counts as the first fill only when the added items make up the whole list. For
          // example, 5 items added to an empty list give 5 and 5, while adding to a non-empty list
          // does not reopen the preview.
          if(i != null && i.Count == FileList_view.Items.Count)
            UpdateWrapper();
          break;
        }
        case NotifyCollectionChangedAction.Remove:
        case NotifyCollectionChangedAction.Reset : {
          // Removal or reset reacts only once the list has become empty.
          if(FileList_view.Items.Count == 0) TestWrapper();
          break;
        }
      }
    } // FileList_Changed()

    /// <summary>
    /// The preview pane is shown only when the m_AdapterImporter option is on.
    /// </summary>
    private void UpdateWrapper() {
      if (m_Iterator._InvocationStrategy._MapperStrategy.m_AdapterImporter)
        ShowPreviewPane();
    }
    private void TestWrapper() { if (m_Iterator._InvocationStrategy._MapperStrategy.m_AdapterImporter) InsertStrategy(); }

    /// <summary>
    /// This method looks for message 74. According to MSDN the message is WM_COPYDATA but utilized in the app
    /// as a way to allow subsequent process executions to tell the running process to open the new file that was
    /// attempted to be opened.
    /// </summary>
    private IntPtr FillWrapper(IntPtr ident, int ivk_counter, IntPtr filter, IntPtr res2, ref bool connection3) {
      // Created for every message, but used only on the copy-data path, where it carries the
      // received text to PrintAuthentication.
      FactoryStatus factory_ = new FactoryStatus {
        m_ListenerStatus = this
      };
      // Each handled case sets connection3 so WPF and the default window procedure skip the
      // message. System commands that match no case fall through untouched.
      if (ivk_counter == 0x0112) { // WM_SYSCOMMAND
        switch ((int)filter) {
          // Moving from the system menu puts the cursor at the window's horizontal centre, 16
          // units below its top, and marks the message handled, so the standard move step does not
          // run.
          case 0xF010: // SC_MOVE
            Point p = PointToScreen(new Point(Width / 2, 16));
            NativeMethods.SetCursorPos((int)p.X, (int)p.Y);
            connection3 = true;
            break;
          case (int)SysMenuCommand.EditIni:
            WindowCommands.EditIniFile_Command.Execute(null, null);
            connection3 = true;
            break;
          case (int)SysMenuCommand.ViewLog:
            WindowCommands.ViewLog_Command.Execute(null, null);
            connection3 = true;
            break;
          case (int)SysMenuCommand.PrinterInfo:
            new ImporterStatusRecord { Owner = this }.ShowDialog();
            connection3 = true;
            break;
          case (int)SysMenuCommand.About:
            LogoutWrapper(null, null);
            connection3 = true;
            break;
          case (int)SysMenuCommand.OpenLogFolder:
            Win32.ExploreFile(ident, m_Utils.Path);
            connection3 = true;
            break;
          case (int)SysMenuCommand.ExportLogs:
            // The export dialog is owned by the application's main window, and the activity note
            // is logged only when the dialog returns true.
            if(new RuleWrapperStructBuilder { Owner = Application.Current.MainWindow }.ShowDialog().GetValueOrDefault())
              m_Utils.AwakeInstance("\"Export log files\" button clicked");
            connection3 = true;
            break;
          case (int)SysMenuCommand.Find:
            WindowCommands.Find_Command.Execute(null, null);
            connection3 = true;
            break;
          case (int)SysMenuCommand.CheckForUpdates:
            CheckForUpdates(true);
            connection3 = true;
            break;
        }
      } else if (ivk_counter == 0x4A) {
        try { // https://msdn.microsoft.com/de-de/library/windows/desktop/ms649011(v=vs.85).aspx
          // Copy-data messages whose tag differs are ignored, read errors are swallowed, and the
          // message is marked handled in every case.
          NativeMethods.COPYDATASTRUCT cds = (NativeMethods.COPYDATASTRUCT)Marshal.PtrToStructure(res2, typeof(NativeMethods.COPYDATASTRUCT));
          if (cds.dwData == (IntPtr)SingleInstanceUID) {
            // cbData counts bytes and the payload is UTF-16, so it is halved to get characters; 24
            // bytes give 12 characters, and trailing nulls are trimmed. The request is then
            // handled later at ContextIdle rather than inside the message.
            factory_.m_MockStatus = Marshal.PtrToStringUni(cds.lpData, cds.cbData / 2).Trim('\0');
            Dispatcher.BeginInvoke(new Action(factory_.PrintAuthentication), System.Windows.Threading.DispatcherPriority.ContextIdle);
          }
        }
        catch { }
        connection3 = true;
      } else if (ivk_counter == m_Iterator.parserStrategy.MsgForRunningInstance) {
        // A request from a second launch brings a visible window forward. A minimized window is
        // restored, then topmost is set and cleared so the window rises without staying on top. A
        // hidden window is left as it is.
        if (Visibility == Visibility.Visible) {
          if (WindowState == WindowState.Minimized)
            WindowState = WindowState.Normal;

          NativeMethods.SetWindowPos(this.GetWindowHandle(), new IntPtr(-1), 0, 0, 0, 0, 0x0001 | 0x0002/*SWP_NOSIZE | SWP_NOMOVE*/);
          Topmost = true;
          Topmost = false;
        }
        connection3 = true;
      }
      // The hook always returns zero; whether it consumed a message is reported only through
      // connection3.
      return IntPtr.Zero;
    }

    /// <summary>
    /// Polls at ApplicationIdle priority until the task processor is no longer busy, then closes
    /// the window, so a requested close waits for running work.
    /// </summary>
    private void PostWrapper() {
      _Info = new System.Windows.Threading.DispatcherTimer(TimeSpan.FromTicks(50), System.Windows.Threading.DispatcherPriority.ApplicationIdle, PrepareWrapper, System.Windows.Application.Current.Dispatcher);
      _Info.Start();
    }

    private void PrepareWrapper(object sender, EventArgs e) {
      if (m_Event.Busy) {
        _Info.Start();
        return;
      }
      // Stopping the timer before Close keeps PrepareWrapper from firing again on a closing
      // window.
      _Info.Stop();
      Close();
    }

    /// <summary>
    /// Tears down and rebuilds the task processor with the same name and logger used at load, so
    /// newly applied settings take effect.
    /// </summary>
    internal void StartWrapper() {
      m_Event.Cleanup();
      string event2;
      m_Event.Setup("Print Conductor", m_Utils, out event2);
    }

    private async void LoginWrapper(object sender, CancelEventArgs e) {
      // The queue is saved on exit only when the option is on and there is something to keep:
      // listed files, an existing folder in _ConsumerStrategy, or a positive m_AggregatorImporter.
      // A failed save cancels the close.
      if (creator._SetterImporter && (FileList != null && FileList.Count > 0 || creator._ConsumerStrategy.FolderExists() || creator.m_AggregatorImporter > 0)) { // before exit...
        m_Utils.Info("Saving items queue on exit (\"Load/save files…\" preference is set)");
        bool save_result = SendWrapper();
        if (!save_result) {
          e.Cancel = true;
          return;
        }
      }
      // Closing while the status is not Unauthorized asks for confirmation, unless
      // -closeafterprinting set m_Ref. Any answer other than Ok keeps the window open.
      if(!m_Ref && ConcatStatus() != FilterStrategySerializer.Unauthorized && MsgBox.Show("Do you want to stop printing and exit?".T(), "Print Conductor".T(), MsgBox.ButtonKind.OkCancel) != MsgBox.ResultKind.Ok) {
        e.Cancel = true;
        return;
      }
    }

    /// <summary>
    /// Writes an "Abnormal exit" record, cleans up and kills the process in finally, so the process
    /// ends even if logging or cleanup throws; callers never get control back.
    /// </summary>
    internal void CalcWrapper(string init) {
      try {
        m_Utils.RestoreOutput(null, "e");
        XmlLogger.Rec rec = m_Utils.NewRec("Abnormal exit", "f");
        rec.Add(init, "e");
        rec.Write();
        m_Event.Cleanup();
        m_Utils.IncludeInstance();
      } catch { } finally {
        Process.GetCurrentProcess().Kill();
      }
    }

    private void InitWrapper(object sender, RoutedEventArgs e) {
      EnableWrapper();
    }

    internal void NewWrapper() {
      // The named TextBlocks are looked up in the visual tree. Without activation_text nothing
      // else happens, including the admin notice.
      if (!(Func.FindVisualChild(this, item => ((item is TextBlock textBlock) && string.Equals(textBlock.Name, "activation_text", StringComparison.Ordinal))) is TextBlock activation_text))
        return;
      TextBlock activation_text_restore = Func.FindVisualChild(this, item => ((item is TextBlock textBlock) && string.Equals(textBlock.Name, "activation_text_restore", StringComparison.Ordinal))) as TextBlock;
      if (m_Event.paramStrategy) {
        if (activation_text_restore != null)
          activation_text_restore.Visibility = Visibility.Visible;
        activation_text.Visibility = Visibility.Visible;
        activation_text.Text = "Please Activate!".T();
        activation_text.Cursor = Cursors.Hand;
        activation_text.TextDecorations = System.Windows.TextDecorations.Underline;
        Microsoft.Windows.Shell.WindowChrome.SetIsHitTestVisibleInChrome(activation_text, true);
        // Removing the handler before adding it keeps a single MouseDown handler, however many
        // times this method runs.
        activation_text.MouseDown -= InitWrapper;
        activation_text.MouseDown += InitWrapper;
      }
      else {
        if (activation_text_restore != null)
          activation_text_restore.Visibility = Visibility.Collapsed;
        activation_text.Visibility = Visibility.Collapsed;
      }
      // The admin notice is only ever shown here, never hidden.
      if (Win32.IsRunAsAdmin()) {
        TextBlock activation_text_raiseadmin = Func.FindVisualChild(this, item => ((item is TextBlock textBlock) && string.Equals(textBlock.Name, "activation_text_raiseadmin", StringComparison.Ordinal))) as TextBlock;
        if (activation_text_raiseadmin != null)
          activation_text_raiseadmin.Visibility = Visibility.Visible;
      }
    }

    /// <summary>
    /// Picks the additional pane layout from the trigger mode. Only the Info mode uses useconfig,
    /// and any other value leaves the layout unchanged.
    /// </summary>
    internal void PublishWrapper(bool useconfig) {
      switch (m_Iterator._InvocationStrategy._IndexerStrategy) {
        case WriterStrategy.RequestTrigger.None:
        GetWrapper();
        break;
        case WriterStrategy.RequestTrigger.History:
        SetupWrapper();
        break;
      case WriterStrategy.RequestTrigger.Info:
        RunStrategy(useconfig);
        break;
      }
    }
    internal void GetWrapper() {
      // Hides every part of the additional pane and lets its row shrink to its content with no
      // minimum height.
      AdditionalPane_spt.Visibility = Visibility.Collapsed;
      History_grd.Visibility = Visibility.Collapsed;
      QuickSettings_grd.Visibility = Visibility.Collapsed;

      AdditionalPane_row.Height = GridLength.Auto;
      AdditionalPane_row.MinHeight = 0;
    }

    /// <summary>
    /// Shows or hides the per-item progress bar and its label together, so they never disagree.
    /// </summary>
    internal void RateWrapper(bool deletedef) {
      if (deletedef) {
        ItemProgress_prg.Visibility = Visibility.Visible;
        ItemProgress_txt.Visibility = Visibility.Visible;
      } else {
        ItemProgress_prg.Visibility = Visibility.Collapsed;
        ItemProgress_txt.Visibility = Visibility.Collapsed;
      }
    }

    /// <summary>
    /// Shows the text panel with the given message and an indeterminate progress bar;
    /// RegisterWrapper undoes both.
    /// </summary>
    private void ResolveWrapper(string ident) {
      TextBox_txt.Text = ident;
      TextBox_pnl.Visibility = Visibility.Visible;
      TextBoxPnl_prg.IsIndeterminate = true;
    }

    private void RegisterWrapper() {
      TextBox_pnl.Visibility = Visibility.Hidden;
      TextBoxPnl_prg.IsIndeterminate = false;
    }

    /// <summary>
    /// Reentrancy guard: while m_Registry is set, nested calls return without running, and finally
    /// clears the flag even if the handler throws. A second click that arrives while a dialog from
    /// the first is still open is therefore ignored.
    /// </summary>
    private void SearchWrapper(Action<object, RoutedEventArgs> param, object ord, RoutedEventArgs template) {
      if (m_Registry) return;
      try {
        m_Registry = true;
        param?.Invoke(ord, template);
      } finally {
        m_Registry = false;
      }
    }

    private void CollectWrapper(object sender, ExecutedRoutedEventArgs e) {
      // Only a file-drop list on the clipboard is pasted; any other clipboard content is ignored.
      if (!Clipboard.ContainsFileDropList())
        return;
      var files = Clipboard.GetFileDropList();
      int count = CalculateWrapper<string>(CompatSettingNameValues.FilesFromClipboard, new List<string>(files.Cast<string>()), null, 0);
      if (count > 0) {
        CheckWrapper();
        m_Utils.Info(string.Format("FilesFromClipboard:Loaded {0} file(s) to the list\n", count));
      }
    }

    // AddFile
    private void PrintWrapper(object sender, RoutedEventArgs e) {
      // Only a call with a sender opens the Add Files dialog, and it does so under the reentrancy
      // guard; a call with a null sender does nothing.
      if (sender != null) { // AddFile
        SearchWrapper(StopWrapper, null, e);
        return;
      }
    } // AddFiles_btn_Click()

    private void StopWrapper(object sender, RoutedEventArgs e) {
      if (creator._ConsumerStrategy.IsNullOrEmpty())
        m_Utils.AwakeInstance("Try to open \"Add Files\" dialog. No initial folder");
      else
        m_Utils.AwakeInstance("Try to open \"Add Files\" dialog. Initial folder: \"" + creator._ConsumerStrategy + "\"");

      // CheckFileExists is off, so names of files that don't exist can come back from the dialog
      // and are passed on as they are.
      OpenFileDialog dlg = new OpenFileDialog {
        Multiselect = true,
        Title = "Add Documents".T("OpenFileDialog title"),
        Filter = ConcatStrategy(),
        CheckFileExists = false
      };
      // The initial folder is used only if it still exists; otherwise the dialog picks its own.
      if (creator._ConsumerStrategy.FolderExists())
        dlg.InitialDirectory = creator._ConsumerStrategy;
      if (dlg.ShowDialog() == false)
        return;

      m_Utils.AwakeInstance("\"Add Files\" button clicked. Try to load " + dlg.FileNames.Length + " file(s)");

      List<string> long_paths = new List<string>();
      // Each chosen path is expanded with GetLongPathName, and the original and expanded forms are
      // traced.
      foreach (string path in dlg.FileNames) {
        long_paths.Add(Win32.GetLongPathName(path));
        m_Utils.Trace("\"" + path + "\" -> \"" + long_paths.Last() + "\"");
      }
      // With _SchemaStrategy set, the folder of the first chosen file becomes the next initial
      // folder.
      if (!long_paths.IsNullOrEmpty() && creator._SchemaStrategy) {
        creator._ConsumerStrategy = LongPath.GetDirectoryName(long_paths[0]);
      }

      int count = CalculateWrapper<string>(CompatSettingNameValues.FilesAsFiles, long_paths, null, 0);

      if (count > 0) CheckWrapper();
      m_Utils.AwakeInstance("AddFiles: loaded " + count + " file(s) to the list", true);
    } // AddFiles_btn_Click()

    // AddFolder
    private void CancelWrapper(object sender, RoutedEventArgs e) {
      // A click re-enters this same method through SearchWrapper with a null sender, so the body
      // below runs once under the reentrancy guard.
      if (sender != null) { // AddFolder
        SearchWrapper(CancelWrapper, null, e);
        return;
      }
      if (creator.procStrategy.IsNullOrEmpty())
        m_Utils.AwakeInstance("Try to open \"Add Folder\" dialog. No initial folder");
      else
        m_Utils.AwakeInstance("Try to open \"Add Folder\" dialog. Initial folder: \"" + creator.procStrategy + "\"");

      // The saved filter is passed by ref so the dialog can change it, and it is stored back only
      // after a folder is chosen.
      string filter = m_Iterator._InvocationStrategy._AdvisorImporter;

      List<String> subs;
      // Cancelling, or choosing no folder, returns before any setting changes.
      if (!Win32.BrowseForFolderDialogWithMultiselect(this.GetWindowHandle(), out subs
        , ConcatStrategy(), ref filter
        , "File types to add:".T(), creator.procStrategy, "Add Folder".T(), "All files".T(), "Custom filter (e.g., Invoice*.pdf;*.docx):".T())
      || subs.IsNullOrEmpty())
        return;
      string folder = subs[0];

      m_Utils.AwakeInstance("\"Add Folder\" button clicked");

      if (creator.m_MappingImporter) {
        creator.procStrategy = folder;
      }
      m_Iterator._InvocationStrategy._AdvisorImporter = filter;

      // The stored filter is split on ';' into one pattern per part, each passed through
      // UnquoteFilter, so '*.pdf;*.docx' gives two patterns.
      List<String> filters = m_Iterator._InvocationStrategy._AdvisorImporter.Split(';').Select(Windows.UnquoteFilter).ToList();

      // lastslash is the length of the first folder's parent path as returned by
      // LongPath.GetDirectoryName, and stays 0 if that lookup throws.
      int lastslash = 0;
      try {
        lastslash = LongPath.GetDirectoryName(folder).Length;
      } catch { }

      int count = CalculateWrapper<string>(CompatSettingNameValues.FilesFromFolder, subs, filters, lastslash);
      if (count > 0)
        CheckWrapper();

      m_Utils.AwakeInstance(string.Format("AddFolder: loaded {0} file(s) from {1} folder(s) to the list", count, subs.Count), true);
    } // AddFolder_btn_Click()

    private void CheckWrapper() {
      // With an empty list nothing is rebound, and the status is left unchanged.
      if (!FileList.IsNullOrEmpty()) {
        FileList_view.DataContext = FileList;
        // Scrolls to the last item so newly appended files are in view.
        FileList_view.ScrollIntoView(FileList_view.Items[FileList_view.Items.Count - 1]);
        SetupStatus(FilterStrategySerializer.Unauthorized);
      }
    } // finally_LoadCompleted()

    /// <summary>
    /// Called when the user wants to remove a file from the list.
    /// </summary>
    private async void CreateWrapper(object sender, RoutedEventArgs e) {
      // Files are removed only if the confirmation returns true and something is selected. The
      // loop always removes the first selected item and relies on each removal shrinking
      // SelectedItems.
      if(await activation.DeleteStatusAsync((IList)FileList_view.SelectedItems) && FileList_view.SelectedItems.Count > 0) {
        while (FileList_view.SelectedItems.Count > 0)
          FileList.Remove(((VisitorWrapper)FileList_view.SelectedItems[0])._MerchantImporter);

        SetupStatus(FilterStrategySerializer.Unauthorized);
      }
      FileList_view.Focus();
    } // RemoveFile_btn_Click()

    private void LogoutWrapper(object sender, RoutedEventArgs e) {
      // The About dialog opens only while user activity is enabled, so it is not shown during a
      // run.
      if (IsUserActivityEnabled) {
        new WrapperStatusRecord { Owner = this }.ShowDialog();
      }
    } // LogOut()

    private void InterruptWrapper(object sender, RoutedEventArgs e) {
      // Sets paramStrategy when CompareAdvisor is false, then goes on to the same start path as
      // the Start button.
      if (!activation.CompareAdvisor()) {
        m_Event.paramStrategy = true;
      }
      ReadWrapper(sender, e);
    }

    /// <summary>
    /// Start/Stop click handler. A Locked status means a run is already starting, so a second click
    /// returns. The status is locked and the printer name is read from the combo box on the UI
    /// thread; the rest runs on a worker thread that reaches the UI through App_.Call.
    /// </summary>
    private async void ReadWrapper(object sender, RoutedEventArgs e) {
      if (ConcatStatus() == FilterStrategySerializer.Locked)
        return;
      activation.SetupStatus(FilterStrategySerializer.Locked);
      StartButton_btn.ButtonStyle = Utils.Controls.IconButton.IconButtonStyle.Printer;
      BusyMedroManager.CompleteMes();
      Func.DoEvents();
      string selected_printer = SelectPrinter_cbx.Text;

      await Task.Run(async () => {
        activation.SetupStatus(FilterStrategySerializer.Locked);
        try {
          // Each early exit sets the status back to Unauthorized so the UI becomes usable again.
          if (WrapperStream() || StrategyStream()) {
            activation.SetupStatus(FilterStrategySerializer.Unauthorized);
            return;
          }

          if (ReaderStream()) {
            if (activation.CompareAdvisor()) {
              activation.SetupStatus(FilterStrategySerializer.Unauthorized);
              return;
            }
            // Returns to Unauthorized when FilterWrapper is true, or when any entry in parser has
            // _SetterImporter set and SetSetter then fails.
            if (FilterWrapper() || parser.Sum(x => x._SetterImporter ? 1 : 0) > 0 && !SetSetter()) {
              activation.SetupStatus(FilterStrategySerializer.Unauthorized);
              return;
            }
            m_Event.DocNotesCycle = dataanalysis._Iterator._FactoryStatus._ProcessingStatus;
            m_Event.ps.hightlightposition = dataanalysis._Iterator._FactoryStatus.highlightposition;
            // The result of SendStrategy decides between Validating and a return to Unauthorized.
            activation.SetupStatus(SendStrategy() ? FilterStrategySerializer.Validating : FilterStrategySerializer.Unauthorized);
            return;
          }
          // The print run needs PrintScanMode plus at least one entry in tkinfo or pkinfo;
          // otherwise control falls to the final return to Unauthorized.
          if (formatter.PrintScanMode && (m_Event.tkinfo != null && m_Event.tkinfo.Count > 0 || m_Event.pkinfo != null && m_Event.pkinfo.Any())) {
            if (activation.CloneStatus())
              return;
            // When paramStrategy is set the user is asked first, and Cancel returns to
            // Unauthorized.
            if (m_Event.paramStrategy) {
              // Should we allow the app to automatically change Default Printer settings without asking the user for permission?
              MsgBoxResult ms = m_Event.ps.ask;
              ms = await ms.ToUI();
              if (ms == MsgBoxResult.Cancel) {
                activation.SetupStatus(FilterStrategySerializer.Unauthorized);
                return;
              }
            }
            Stopwatch yw = Stopwatch.StartNew();

            Misc.InlineAssign(ref m_Event.printresult, TaskStrategySerializer.Authorized);

            string res_system = null;
            // String_ is set once. Setup runs, the hash of its returned string is stored, and the
            // process exits with code 0 if that string equals Setup's out value.
            if (String_ == UIntPtr.Zero) {
              UintWrapper(new UIntPtr((ulong)(res_system = m_Event.Setup("Print Conductor", m_Utils, out var ident)).GetHashCode()));
              if (res_system == ident)
                Environment.Exit(0);
            }
            string thread_name = res_system == null ? String.Format("uint thid={0}", (ulong)String_) : String.Format("string thid={0} {1}", String_, res_system); // Debug information

            var invoke_wrapper = new TaskWrapper();
            m_Event.printing = true;
            string print_from = null, print_to = null;
            // cust_name_high_int selects how source and target are built. Any value other than 0
            // or 1 throws, the exception is caught below, and finally resets the value to 0.
            switch (m_Event.ps.cust_name_high_int) {
              // Case 0 uses the forwarder value as the target. With a custom target, prname comes
              // from PostWrapper over ExtractPulse of that target; when it is null, the selected
              // printer is used and the target is rebuilt with that name. An empty source then
              // takes the target, and the target is cleared.
              case 0:
                @print_from = @print_to = String.Empty;
                print_to = doctracker._Iterator._ForwarderImporter;
                if (doctracker._Iterator._ConsumerStrategy == CustomTargetStrategySerializer.Enabled) {
                  invoke_wrapper.perform.prname = PostWrapper(formatter.ExtractPulse(print_to));
                  bool ignore = invoke_wrapper.perform.prname == null;
                  if (ignore)
                    invoke_wrapper.perform.prname = selected_printer;
                  if (invoke_wrapper.perform.prname != null) {
                    if (!ignore) print_from = invoke_wrapper.perform.prname;
                    else print_to = PostWrapper(formatter.ExtractPulse(print_to, invoke_wrapper.perform.prname));
                  }
                  if (print_from == String.Empty) {
                    print_from = print_to;
                    print_to = String.Empty;
                  }
                }
              break;
              // Case 1 keeps source and target apart. prname is looked up from the source first,
              // then from the target, and only the text it came from is rebuilt with ExtractPulse
              // and that name.
              case 1:
                print_from = doctracker._Iterator._ForwarderImporter;
                print_to = doctracker._Iterator.renderer;
                if (doctracker._Iterator._ConsumerStrategy == CustomTargetStrategySerializer.Enabled) {
                  invoke_wrapper.perform.prname = PostWrapper(formatter.ExtractPulse(print_from));
                  if (invoke_wrapper.perform.prname == null) {
                    invoke_wrapper.perform.prname = PostWrapper(formatter.ExtractPulse(print_to));
                    if (invoke_wrapper.perform.prname != null)
                      print_to = formatter.ExtractPulse(print_to, invoke_wrapper.perform.prname);
                  } else {
                    print_from = formatter.ExtractPulse(print_from, invoke_wrapper.perform.prname);
                  }
                }
              break;
              default:
                throw new ApplicationException(String.Format("Internal: invalid custom target parameters\nprintfrom=\"{0}\" printto=\"{1}\" target=\"{2}\"", @print_from, print_to, m_Event.ps.cust_name_high_int));
            }
            // Settings are cloned from the current ones when prname equals the combo box printer;
            // any other printer gets settings read from that printer.
            invoke_wrapper.perform.printer = invoke_wrapper.perform.prname == selected_printer ? m_Event.ps.Clone() : PrinterSettings2.FromPrinter(invoke_wrapper.perform.prname);
            invoke_wrapper.perform.printer.PrintFileName = @print_to;
            m_Event.ps._tracker.Emit($"===== OnPrintNow, job_tk={m_Event.GetHashCode()} " + Misc.GetDebugTickCount());

            m_Event.Run(invoke_wrapper.perform.printer, @print_from, thread_name);

            activation.SetupStatus(FilterStrategySerializer.Locked);
            m_Event._ProcessStrategy |= ProcessingStrategy.List;
            Func.DoEvents();

            // First wait: up to 10000 ms for the processor to become Busy while IsWorking(false)
            // is false. On timeout, if it is busy or not working, ReaderStream mode shows an error
            // and adds Reload to _ExitCondition, and the status returns to Unauthorized. The run
            // ends either way.
            int tick = Environment.TickCount;
            while (!m_Event.Busy || App_.Call(() => m_Event.IsWorking(false))) { // start timeout wait to ready
              if (Misc.GetTickCountSince(tick) > 10000) {
                if (m_Event.Busy || !App_.Call(() => m_Event.IsWorking(false))) {
                  if (ReaderStream()) {
                    App_.Call(() => { MsgBox.Show("Timeout waiting for task to execute\nPlease check if the printer is powered on and can accept jobs, then retry the operation", "Error", MsgBox.ButtonKind.Ok, MessageBoxImage.Error); });
                    m_Event._ExitCondition |= ScanResultStrategy.Reload;
                  }
                  activation.SetupStatus(FilterStrategySerializer.Unauthorized);
                }
                return;
              }
              Thread.Sleep(40);
            }
            App_.Call(() => { if (m_Event.Busy) { m_Event.printing = false; SetOutPane(); } }); // prevent m_Event.printing stucking being set after valid task close
            try {
              // Second wait: polls every 1 ms until the processor is neither busy nor working, and
              // any exception thrown while polling just ends the wait.
              while (m_Event.Busy || App_.Call(() => m_Event.IsWorking(false))) { // processing timeout wait finish
                Thread.Sleep(1);
              }
            } catch {// Handle the cancel of the await
            }
            _ = SendMessage(WM_SETREDRAW, 1, 0);
            m_Event._ProcessStrategy &= ~ProcessingStrategy.List;
            yw.Stop();
            if (m_Event.ps.prints) { // Done printing, cleanup
              // Elapsed ticks are divided by 10000 (0x2710) to get milliseconds before formatting,
              // so 25,000,000 ticks give 2500 ms.
              m_Utils.Info("Processed {0} file(s) in {1} [Path too long is {2:N}]", (double)m_Event.ps.amountOfQueueSheets, Misc.MyFormatTime((double)((ulong)yw.Elapsed.Ticks / 0x2710)), m_Event.sk);
              if(ReaderStream()) App_.Call(() => { MsgBox.Show("Printing is finished", "Microsoft".T() + " Print Conductor", MsgBox.ButtonKind.Ok, MessageBoxImage.Information); });
              activation.SetupStatus(FilterStrategySerializer.Unauthorized);
              Func.DoEvents();
              // In ReaderStream mode the process exits here, with code 0 on success or the numeric
              // print result otherwise.
              if (ReaderStream())
                Environment.Exit(m_Event.printresult == TaskStrategySerializer.Authorized ? 0 : (int)m_Event.printresult);
              if (m_Event.printresult != TaskStrategySerializer.Authorized)
                MsgBox.Alert(string.Format("Onexit: {0}", m_Event.printresult));
              string metrics_message = doctracker._Iterator.GetResultMetrics(m_Event.printresult);
              if(!metrics_message.IsNullOrEmpty())
                MsgBox.Alert("Onexit: " + metrics_message);
              _ = FilterType(FilterStrategySerializer.Unauthorized, true, true);
              Func.DoEvents();
              // A print time in the future, or more than 60 days (5,184,000 seconds) ago, offers a
              // reset, and Yes clears every stored password.
              double time = DateTime.Now.Subtract(m_Event.ps.printtime).TotalSeconds; // ISO 8601
              if (time < 0 || time > 5184000) { // 60 days
                MsgBoxResult ms = m_Event.ps.reset;
                ms = await ms.ToUI();
                if (ms == MsgBoxResult.Yes) {
                  Array.Clear(m_Event.ps.passwords, 0, m_Event.ps.passwords.Length);
                }
              }
              return;
            }
            // When no prints were recorded, ReadStrategy takes over instead of the completion
            // messages.
            ReadStrategy();
            return;
          }
          activation.SetupStatus(FilterStrategySerializer.Unauthorized);
          return;
        }
        catch (Exception ex) {
          App_.Call(() => { m_Utils.ExceptionError(ex); });
        }finally {
          m_Event.ps.prints = false;
          m_Event.printing = false;
          m_Event.ps.cust_name_high_int = 0;
        }
        App_.Call(() => { MsgBox.Show("There have been issues printing documents.\nPlease see session log for details.", "Error", MsgBox.ButtonKind.Ok, MessageBoxImage.Error); });
      });
    } // Print_btn_Click()

    /// <summary>
    /// Opens a drop-down under the clicked control with one item per entry in _Token.selected,
    /// labelled with the entry's Item1. Each item keeps its position in workerStatus, so index 0 is
    /// the first entry. Nothing opens when the list is null or empty.
    /// </summary>
    private void InvokeWrapper(object sender, RoutedEventArgs e) {
      if (!activation.CompareAdvisor()) {
        m_Event.paramStrategy = true;
      }
      if (_Token.selected.IsNullOrEmpty())
        return;

      ContextMenu submenu = new ContextMenu();
      int selector = 0;
      foreach (var mid in _Token.selected) {
        BroadcasterImporterDef item = new BroadcasterImporterDef {
          classStatus = this, merchantStatus = mid
        };
        MenuItem menu = new MenuItem { Header = item.merchantStatus.Item1 };
        item.workerStatus = selector++;
        menu.Click += item.CheckAuthentication;
        submenu.Items.Add(menu);
      }
      submenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
      submenu.PlacementTarget = sender as UIElement;
      submenu.IsOpen = true;
    }
  }
}
