/*
 * Adapts the task-processing Printer to the main window: it sends cancel checks, failures and
 * progress reports to the Advisor window and adds one-time printer-setting steps before printing.
 * Setup caches the main window, and every override below then uses that reference. PrintFile can
 * restore the default printer settings once before a print, under control of flags set from
 * outside. Progress callbacks arrive as INI text and update the main window's progress bar and
 * caption. The query overrides pass through to the base class and, when on the UI thread, reset
 * the indicator that callbacks switch on.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using Utils;
using Utils.Localization;
using TaskProcessor;
using PrintConductor.Schemes;
using PrintConductor.Structs;
using TaskProcessor.Communicator;
using Utils.Controls;

namespace PrintConductor.Definitions
{
    //--------------------------------------------------------------------------
    public class PublisherStrategy : Printer
    {
        //----------------------------------------------------------------------
        public override bool Setup(string v, XmlLogger loger, out string procerr, bool applydef)
        {
            // The Advisor reference is cached before base.Setup, because the cancel check,
            // callbacks and print overrides all use it.
            _BaseStrategy = Application.Current.MainWindow as Advisor;

            if (base.Setup(v, loger, out procerr, applydef) == false)
            {
                // If the base class gives no error text, a fixed message is logged instead, so the
                // log never has an empty failure line.
                loger.Error(procerr.IsNullOrEmpty() ? "TaskProc init failed" : procerr);
                return false;
            }

            return true;
        }

        //----------------------------------------------------------------------
        protected override bool IsCancelling()
        {
            // Work stops when either the base Cancel flag is set or the main window reports a
            // cancel request.
            return base.Cancel || _BaseStrategy.SetWrapper();
        }

        //----------------------------------------------------------------------
        protected override void OnWaitForTL()
        {
            Func.DoEvents();
        }

        //----------------------------------------------------------------------
        protected override void OnAbnormalExit(Utils.RC rc, string errmsg)
        {
            // TaskLauncherBroken only shows a contact-support message; every other code shows a
            // reinstall message and also passes the text to the main window through CalcWrapper.
            if (rc == Utils.RC.TaskLauncherBroken)
                RichMsgBox.Show("Error (TaskLauncher failed).\nPlease, contact support for instructions\n\n" + errmsg,
                                T._("Alert"), RichMsgBox.ButtonKind.Close, MessageBoxImage.Error);
            else
            {
                RichMsgBox.Show("Severe error (TaskLauncher failed).\nPlease, reinstall Print Conductor\n\n" + errmsg,
                                T._("Alert"), RichMsgBox.ButtonKind.Close, MessageBoxImage.Error);
                _BaseStrategy.CalcWrapper(errmsg);
            }
        }

        //----------------------------------------------------------------------
        public override Utils.RC PrintFile(Utils.FileSource source, PrintFileParam ps = null)
        {
            // When the comparator on the main window's creator is enabled, the window is notified
            // before each file is printed.
            if (_BaseStrategy.creator.m_ComparatorStrategy.enabled == true)
            {
                _BaseStrategy.MoveWrapper();
            }

            // The default printer settings are restored only when a restore is pending and
            // _ProductStrategy is not set; this.ps is the printer settings field, not the ps
            // parameter.
            if (proccesorStrategy && !_ProductStrategy)
            {
                log.Info("Try to restore default Devmode");
                string err;
                if (PrinterWrapper.SetSettingsAsDefault(this.ps.PrinterName, this.ps.Devmode, out err) == false)
                {
                    log.Error("Restore Devmode failed: \"" + err + "\"");
                    // When the restore fails, the file is not printed and the pending flag stays
                    // set, so the next call tries again.
                    return Utils.RC.TaskLauncherFailed;
                }
                // Clearing the flag makes the restore happen only once for each request.
                proccesorStrategy = false;
            }

            var rc = base.PrintFile(source, ps);
            // _ProductStrategy is cleared after every print, so it skips the restore for only one
            // call.
            _ProductStrategy = false;
            // The indicator is touched only on the UI thread; on other threads the call is
            // skipped, not marshalled.
            if (Application.Current.Dispatcher.CheckAccess() == true)
                _BaseStrategy.RateWrapper(false);
            return rc;
        }

        //----------------------------------------------------------------------
        protected override void OnCallback(string s)
        {
            // Callbacks are dropped while filterStrategy is set or when they come from a thread
            // other than the UI thread.
            if (filterStrategy == true || !Application.Current.Dispatcher.CheckAccess())
                return;

            IniFile progressInfo = new IniFile();
            if (progressInfo.LoadFromString(s))
            {
                if (progressInfo.EntryExists("Callback", "BeginDoc"))
                    _BaseStrategy.RateWrapper(true);
                else if (progressInfo.EntryExists("Callback", "EndDoc"))
                    _BaseStrategy.RateWrapper(false);
                else
                {
                    // Any callback other than BeginDoc or EndDoc is treated as progress and keeps
                    // the indicator on.
                    _BaseStrategy.RateWrapper(true);

                    decimal pos = progressInfo.GetFloat("Callback", "Pos", -1);
                    // A missing Pos reads as -1, which shows an indeterminate bar with empty text.
                    if (pos < 0)
                    {
                        _BaseStrategy.ItemProgress_prg.IsIndeterminate = true;
                        _BaseStrategy.ItemProgress_txt.Text = "";
                    }
                    else
                    {
                        _BaseStrategy.ItemProgress_prg.IsIndeterminate = false;
                        // Pos is a fraction, so 0.25 gives a bar value of 25.
                        _BaseStrategy.ItemProgress_prg.Value = (double)pos * 100;

                        // Adding 1 makes the stage number count from 1 in the caption.
                        int stage      = 1 + progressInfo.GetInt("Callback", "Grain", 1, 0); // make 1-bazed
                        int stagecount = progressInfo.GetInt("Callback", "Grain", 1, 1);

                        // The decimal place is dropped when the tenths-of-a-percent digit is zero:
                        // 0.25 gives 250 % 10 = 0 and prints as 25%, while 0.253 gives 253 % 10 =
                        // 3 and prints as 25.3%.
                        if ((pos * 1000) % 10 < 1) // %0.1
                            _BaseStrategy.ItemProgress_txt.Text = $"Stage {stage} of {stagecount}, " + $"{pos:P0}";
                        else
                            _BaseStrategy.ItemProgress_txt.Text = $"Stage {stage} of {stagecount}, " + $"{pos:P1}";

                        // The Pid value is cast to ProcId, and its description is added to the
                        // caption, for example as "... Printing...".
                        ProcId procId = (ProcId)progressInfo.GetInt("Callback", "Pid", -1, 0);
                        _BaseStrategy.ItemProgress_txt.Text += " " + Func.GetDescription_Ing(procId).CapitalizeFirstLetter() + "...";
                    }
                }
            }
        }

        //----------------------------------------------------------------------
        public override Utils.RC GetFileMetadata(string filepath, in List<string> srcPwd, string temppath, out Dictionary<string, string> metadata, bool pdfa)
        {
            // Like the counting overrides below, this returns the base result unchanged and only
            // switches off the indicator that callbacks may have switched on.
            var rc = base.GetFileMetadata(filepath, srcPwd, temppath, out metadata, pdfa);
            if (Application.Current.Dispatcher.CheckAccess() == true)
                _BaseStrategy.RateWrapper(false);
            return rc;
        }

        public override Utils.RC GetAttachments(string filepath, string outputfolder, out List<Archive.Entry> saved, in List<string> pwd)
        {
            var rc = base.GetAttachments(filepath, outputfolder, out saved, pwd);
            if (Application.Current.Dispatcher.CheckAccess() == true)
                _BaseStrategy.RateWrapper(false);
            return rc;
        }

        //----------------------------------------------------------------------
        public override Utils.RC GetAttachmentCount(string key, string dic, out int y, in List<string> pwd)
        {
            var rc = base.GetAttachmentCount(key, dic, out y, pwd);
            if (Application.Current.Dispatcher.CheckAccess() == true)
                _BaseStrategy.RateWrapper(false);
            return rc;
        }

        //----------------------------------------------------------------------
        public override Utils.RC GetPagesCount(string srcfile, string subset, out int count, bool xflow, bool visibletext, List<string> pwd)
        {
            var rc = base.GetPagesCount(srcfile, subset, out count, xflow, visibletext, pwd);
            if (Application.Current.Dispatcher.CheckAccess() == true)
                _BaseStrategy.RateWrapper(false);
            return rc;
        }

        //----------------------------------------------------------------------
        public override Utils.RC GetColorBWPagesCount(string srcfile, string ranges, out int nbc, out int nbbw, out int nbstd, bool xflow, List<string> pwd)
        {
            var rc = base.GetColorBWPagesCount(srcfile, ranges, out nbc, out nbbw, out nbstd, xflow, pwd);
            if (Application.Current.Dispatcher.CheckAccess() == true)
                _BaseStrategy.RateWrapper(false);
            return rc;
        }

        //----------------------------------------------------------------------
        protected override void OnFillLoadingSettings(Utils.IniFile loadingini)
        {
            base.OnFillLoadingSettings(loadingini);
            // The date culture from the application is added after the base settings are filled,
            // so it overrides any value the base set for this key.
            loadingini.SetString("LoadingSettings", "MSG.DateCulture", (Application.Current as IssuerStatusSchema).m_ExporterStrategy);
        }

        //----------------------------------------------------------------------
        internal Tp_PrinterProfile DefineValue()
        {
            // Captures the printer name and devmode from the current printer settings into a
            // profile object.
            return new Tp_PrinterProfile
            {
                printerName = ps.PrinterName,
                devmode     = ps.Devmode
            };
        }

        #region Private members
        public bool paramStrategy = false;
        private Advisor _BaseStrategy;
        /// <summary>
        /// When set, OnCallback ignores every progress report.
        /// </summary>
        internal bool filterStrategy;
        /// <summary>
        /// A pending request to restore the default devmode before the next PrintFile.
        /// </summary>
        internal bool proccesorStrategy;
        /// <summary>
        /// When set, the pending devmode restore is skipped for the next PrintFile only.
        /// </summary>
        internal bool _ProductStrategy;
        #endregion
    }
}
