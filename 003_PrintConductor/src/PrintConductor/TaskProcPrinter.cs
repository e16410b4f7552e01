/*
 * Adapts the shared Printer worker to this WPF application. It routes cancellation, waiting,
 * abnormal exits and progress callbacks to the main window, and hides the main window's per-item
 * progress once each print, metadata, attachment or page-count call returns. Setup must run before
 * the other overrides, because that is where the main window reference is taken; the constructor
 * leaves it unset. Print settings are kept in a WorkerCfg that loads and saves together with the
 * base settings in the same INI section. Progress arrives as INI text in OnCallback, which turns
 * it into the bar value and a caption with page, percentage and stage.
 */
using System;
using System.Collections.Generic;
using System.Timers;
using System.Windows;
using Utils;
using Utils.Localization;
using static PrintConductor.MainWindow;
using System.Windows.Controls;
using TaskProcessor.Communicator;
using TaskProcessor;
using System.Runtime.Remoting.Messaging;

namespace PrintConductor {
  public class TaskProcPrinter : TaskProcessor.Communicator.Printer {
    MainWindow m;
    /// <summary>The print settings (printer, DEVMODE, copies, duplex, trays ...), kept with the printer's section of the INI.</summary>
    internal WorkerCfg settings;

    public TaskProcPrinter() {
      settings = new WorkerCfg(this);
    }

    /// <summary>
    /// Declared new rather than override, so the WorkerCfg part loads only when the call is made
    /// through a TaskProcPrinter reference. The base settings load first.
    /// </summary>
    new public void LoadPrintSetting(IniFile ini, string section) {
      base.LoadPrintSetting(ini, section);
      settings.Load(ini, section);
    }

    public override void SavePrintSetting(IniFile ini, string section) {
      base.SavePrintSetting(ini, section);
      settings.Save(ini, section, RememberPrinterNameAndSettings);
    }

    override public void Setup(string AppName, Logger log, bool tlVisible) {
      m = Application.Current.MainWindow as MainWindow;
      base.Setup(AppName, log, tlVisible);
    }

    override protected bool IsCancelling() {
      return m.IsCancelling();
    }

    override protected void OnWaitForTL() {
      // Pumps pending UI messages while waiting, so the window stays responsive.
      DispatcherHelper.DoEvents();
    }

    override protected void OnAbnormalExit(string reason) {
      _= StyledMessageBox.Show( "Printer process exited with reason:\r\n" + reason, "Error", StyledMessageBox.ButtonKind.OK, MessageBoxImage.Error);
      // The message box is shown before FatalError is called, so the user sees the reason first.
      m.FatalError(reason);
    }
    override public ERetcode PrintFile(string filepath, string archive, PrintFileParam pfp = null) {
      ERetcode rv = base.PrintFile(filepath, archive, pfp);
      m.SetItemProgressVisible(false);
      return rv;
    }

    override protected void OnCallback(string clbData) {
      // The callback updates WPF controls, so calls that arrive off the UI thread are dropped
      // rather than marshalled.
      if (!Application.Current.Dispatcher.CheckAccess()) return;
      IniFile clb = new IniFile();
      if (clb.LoadFromString(clbData)) {
        // A Failure entry shows the progress area without updating it. A Success entry hides it.
        // Anything else is treated as a progress report.
        if (clb.EntryExists(mPFS.HDRSectionCallback, mPFS.HDRKeyCLBVALUE_Failure, -1)) {
          m.SetItemProgressVisible(true);
        } else if (clb.EntryExists(mPFS.HDRSectionCallback, mPFS.HDRKeyCLBVALUE_Success, -1)) {
          m.SetItemProgressVisible(false);
        } else {
          m.SetItemProgressVisible(true);
          decimal progress = clb.GetFloat( mPFS.HDRSectionCallback, mPFS.HDRKeyCLBVALUE_Progress, -1M, 0);
          // A negative value, such as the -1M passed to GetFloat, switches the bar to
          // indeterminate and clears the caption.
          if (progress < 0M) {
            m.ItemProgress_prg.IsIndeterminate = true;
            m.ItemProgress_txt.Text = "";
            return;
          } else {
            m.ItemProgress_prg.IsIndeterminate = false;
            m.ItemProgress_prg.Value = (double)progress*100.0;
          }
          // The Position entry is read twice, with a trailing 0 and then 1. The first value is
          // shifted by one for display and the second is the page total.
          int ind = 1 + clb.GetInt(mPFS.HDRSectionCallback, mPFS.HDRKeyCLBVALUE_Position, 1, 0);
          int all = clb.GetInt(mPFS.HDRSectionCallback, mPFS.HDRKeyCLBVALUE_Position, 1, 1);
          // The fractional part of the percentage picks the format. For 0.456 the percentage is
          // 45.6 with remainder 0.6, shown as 45.6%. For 0.45 the remainder is 0, shown as 45%.
          decimal decim = (progress * 100.0M) % 1.0M;
          string s = string.Format("Page {0}/{1} - ", ind, all) + ((decim >= 0.1M) ? string.Format("{0:0.0}%", progress * 100.0M) : string.Format( "{0:0}%", progress * 100.0M) );
          ProcId what = (ProcId)clb.GetInt(mPFS.HDRSectionCallback, mPFS.HDRKeyCLBVALUE_State, -1, 0);
          s += " - " +Func.GetDescription_Ing(what).CapitalizeFirstLetter() + "...";
          m.ItemProgress_txt.Text = s;
        }
      }
    }


    override public ERetcode GetFileMetadata(string filepath, in List<string> srcPwd, string metadataSectionName, out Dictionary<string, string> meta) {
      ERetcode rv = base.GetFileMetadata(filepath, srcPwd, metadataSectionName, out meta);
      m.SetItemProgressVisible(false);
      return rv;
    }
    override public ERetcode GetAttachments(string filepath, out List<Archive.Entry> outFiles, in List<string> srcPwd) {
      ERetcode rv = base.GetAttachments(filepath, out outFiles, srcPwd);
      m.SetItemProgressVisible(false);
      return rv;
    }

    override public ERetcode GetPagesCount(string filepath, string archive, out int pagesCount, bool exactButSlowly, List<string> srcPwd) {
      ERetcode rv = base.GetPagesCount(filepath, archive, out pagesCount, exactButSlowly, srcPwd);
      // Page counting may run off the UI thread, so the progress area is touched only on the
      // dispatcher thread.
      if (Application.Current.Dispatcher.CheckAccess()) m.SetItemProgressVisible(false);
      return rv;
    }
    override public ERetcode GetColorBWPagesCount(string filepath, string archive, out int pagesCount, out int colorPagesCount, out int bwPagesCount, bool exactButSlowly, List<string> srcPwd) {
      ERetcode rv = base.GetColorBWPagesCount(filepath, archive, out pagesCount, out colorPagesCount, out bwPagesCount, exactButSlowly, srcPwd);
      if (Application.Current.Dispatcher.CheckAccess()) m.SetItemProgressVisible(false);
      return rv;
    }
  }



}
