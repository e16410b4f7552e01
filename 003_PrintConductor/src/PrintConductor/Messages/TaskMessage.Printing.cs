/*
 * Prints the file list shown in the TaskMessage window, either item by item or by collecting the
 * items into one SinglePrintJob that is printed once all passes are done. ProcessFiles2 starts,
 * pauses or resumes a run, sets up a ParserContainerDic context and its cover-page templates, runs
 * context.CheckList once per set, and then reports the results and sets the final state.
 * ReflectParamsAsync handles one list item: it applies optional waits and per-item printer
 * settings, then either adds the file to the shared job or prints it at once, recording printed
 * and failed entries. The state read by ForgotWatcher and set by PrintWatcher, the attr flag,
 * m_Request and m_Object.ps are shared between the two methods. The m_Callback, m_Item and pool
 * fields keep a paused run's lists and job so a later call can continue it.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Diagnostics.CodeAnalysis;
using System.IO.Pipes;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;
using PrintConductor.Common;
using PrintConductor.Controls;
using PrintConductor.Messages.Settings;
using PrintConductor.Messages.ViewPreparation;
using PrintConductor.Serialization;
using PrintConductor.Visitors;
using TaskProcessor.Communicator;
using TaskProcessor.Processor;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Views;
using AluminumTray;
using Point = System.Drawing.Point;

namespace PrintConductor.Messages
{
    public partial class TaskMessage : Window, INotifyPropertyChanged, IComponentConnector, IStyleConnector
    {
        /// <summary>
        /// Processes one list item and returns its final code, which is also left in
        /// item.factoryContainer. Per-item printer settings are swapped into m_Object.ps only while
        /// that item prints and are always put back. A failure adds one entry to failedFiles, and a
        /// success with an immediate print adds one entry to printedFiles for each output file.
        /// When the user chooses to retry the item, the entry added by the failed attempt is
        /// removed before the next attempt.
        /// </summary>
        private async Task<RC> ReflectParamsAsync(AccountContainer item, List<StatisticPrnItem> failedFiles, int setNo, List<StatisticPrnItem> printedFiles, SinglePrintJob spjob,
            string htmlTemplate_CoverPage, string htmlTemplate_EndCoverPage, string htmlTemplate_AttachmentsCoverPage)
        {
            // Declared outside the try block so the finally block can still restore the shared
            // print settings if an exception occurs after they were swapped.
            PrintSettings previousPrintSettings = null;
            // If no later step in this method assigns a code, the item ends with RcOther and is
            // marked as an error.
            item.factoryContainer = RC.RcOther;
            try
            {
                // The queue wait runs only when _VisitorComparator is set, because the && stops
                // evaluation when that flag is false. A timed-out or failed wait aborts the item
                // before it is marked Running.
                if (m_Facade._VisitorComparator && !WaitUntilPrinterQueueIsEmpty(m_Object.ps.PrinterName, FindModel))
                {
                    config.Error("Waiting until printer queue is empty failed (1)");
                    return RC.RcOther;
                }
                // The optional delay is skipped while m_Request is zero or negative; ProcessFiles2
                // resets m_Request to 0 at the start of a fresh run.
                if (m_Facade.ruleComparator > 0 && m_Request > 0)
                {
                    var watcher = new AuthenticationContainerMessage();
                    // Converts the delay from seconds to milliseconds, so a setting of 10 gives a
                    // 10000 ms limit.
                    watcher._ProducerWatcher = TimeSpan.FromSeconds(m_Facade.ruleComparator).TotalMilliseconds;
                    try
                    {
                        var startTime = DateTime.Now.Ticks;
                        // The progress panel and its cancel button are shown only for delays
                        // longer than 5 seconds; shorter delays wait without any visible feedback.
                        if (m_Facade.ruleComparator > 5)
                        {
                            CustomProgress_txt.Text = string.Format(T._("Waiting {0} seconds…"), m_Facade.ruleComparator);
                            CustomProgress_prg.Value = 0;
                            CustomProgress_pnl.Visibility = Visibility.Visible;
                            CustomProgressCancel_btn.Click += watcher.InstantiateList;
                        }
                        while (true)
                        {
                            // Polls roughly every 10 ms on the UI thread and pumps window messages
                            // on each pass, so the window stays responsive and state changes made
                            // by button clicks are seen during the wait.
                            Thread.Sleep(10);
                            Win32.AppProcessMessages();
                            Func.DoEvents();
                            // Any state other than StmlPrinting ends the wait and the item with
                            // RcOther; the finally block below still unhooks the cancel handler
                            // and hides the panel.
                            if (ForgotWatcher() != StructModelVisitor.StmlPrinting)
                                return RC.RcOther;

                            var elapsedTime = TimeSpan.FromTicks(DateTime.Now.Ticks - startTime).TotalMilliseconds;
                            if (elapsedTime > watcher._ProducerWatcher)
                                break;
                            // Progress is the elapsed share of the delay, so 2500 ms into a 10000
                            // ms wait shows 25.
                            CustomProgress_prg.Value = 100.0 * elapsedTime / watcher._ProducerWatcher;
                        }
                    }
                    finally
                    {
                        // Detaches the handler so repeated items do not stack several
                        // subscriptions on the same button.
                        CustomProgressCancel_btn.Click -= watcher.InstantiateList;
                        CustomProgress_pnl.Visibility = Visibility.Collapsed;
                    }
                }
                // The status is set and the list refreshed before any printing, so the row shows
                // the item as Running while the work below blocks.
                item.m_InfoContainer = AccountContainer.Status.Running;
                FileList_view.Items.Refresh();
                Func.DoEvents();

                config.ViewProperty(this, item);

                var failedFilesCountBefore = 0;
                while (true)
                {
                    config.GetPos(ref item.readerContainer, ref item.prototypeContainer);
                    // Records the failure count before each attempt so a retry can tell whether
                    // this attempt added exactly one failure.
                    failedFilesCountBefore = failedFiles.Count;
                    // When RunComparator returns false, nothing is printed in this pass, but the
                    // retry decision below is still made.
                    if (await RunComparator(item))
                    {
                        var exporter = new OrderContainerDic();

                        var si = new IniFile();
                        var itemIdx = FileList_view.Items.IndexOf(item);
                        // Macro numbers are 1-based: the first list row gives ListItemNo 1, and
                        // setNo 0 gives SetNo 1.
                        si.SetInt("MacrosInfo", "ListItemNo", itemIdx + 1);
                        si.SetInt("MacrosInfo", "SetNo", setNo + 1);

                        // Each earlier printedFiles entry is passed to PopList, with numbering
                        // starting from 0, and the result is written to the MacrosInfo section of
                        // si.
                        exporter.prototypeWatcher = new Tp_PrintPageNumbering(){startNumber = 0};
                        printedFiles.ForEach(exporter.PopList);
                        exporter.prototypeWatcher.Set(si, "MacrosInfo", "");

                        if (spjob != null)
                        {
                            // The watermark edit-operation section exists only while this file is
                            // added: it is written before AddFile and removed right after it, so
                            // the watermark settings do not carry over to other items.
                            var editOpersSectionName = EditOperationsHelper.MakeSectionName(1023, ProcId.PiWatermarkText);
                            if (LogoutWatcher())
                            {
                                spjob.applyAllEditOpersWhenCnv2PDF = true;
                                m_Facade._InstanceComparator.ps.pagesCollage.printTextWatermark.Set(m_Facade._InstanceComparator.EditOperSettings, editOpersSectionName, null);
                            }

                            /*
                             * Append file to SinglePrintJob
                             */
                            item.factoryContainer = spjob.AddFile
                                (item.ConcatAlgo(), item.Archive,
                                htmlTemplate_CoverPage, htmlTemplate_EndCoverPage, htmlTemplate_AttachmentsCoverPage, 
                                item.writerContainer!=null?item.writerContainer.ReflectException("Query"):null, si);

                            if (LogoutWatcher())
                                m_Facade._InstanceComparator.EditOperSettings.RemoveSection(editOpersSectionName);

                            // In single-job mode a success only means the file was added to the
                            // job; printed entries for it are produced later, when ProcessFiles2
                            // prints the whole job.
                            if (item.factoryContainer == RC.RcNoError)
                            {
                                item.CreateException();
                            }
                            else
                            {
                                failedFiles.Add(new StatisticPrnItem
                                {
                                    srcFilepath = item.ConcatAlgo(),
                                    filepath = item.ConcatAlgo(),
                                    rc = item.factoryContainer,
                                    srcListIdx = itemIdx
                                });
                            }
                        }
                        else
                        {
                            var ini = new IniFile();
                            ini.SetString("Localization", "Language", _Dispatcher.regComparator);

                            var bPrinterReset = false;
                            /*
                             * Try to set printer
                             */
                            if (item.HasSeparateSettings)
                            {
                                if (!item.PrinterProfile.IsNullOrEmpty())
                                {
                                    // Settings are swapped only when the item's printer profile
                                    // differs from the current one; a matching profile leaves
                                    // m_Object.ps untouched.
                                    var currentPrinterProfile = m_Object.StartProperty();
                                    if (!item.PrinterProfile.Equals(ref currentPrinterProfile))
                                    {
                                        previousPrintSettings = m_Object.ps; // remember
                                        m_Object.ps = m_Object.ps.Clone(); // clone to modify printer name and devmode
                                        if (m_Object.ps.PrinterName != item.PrinterProfile.printerName)
                                        {
                                            m_Object.ps.PrinterName = item.PrinterProfile.printerName;
                                        }
                                        m_Object.ps.Devmode = item.PrinterProfile.devmode;
                                        // A failed queue wait does not stop the steps that follow,
                                        // but bPrinterReset prevents the print. If setting the
                                        // devmode then also fails, its code RcApi12127 replaces
                                        // RcOther as the item's result.
                                        if (!WaitUntilPrinterQueueIsEmpty(m_Object.ps.PrinterName, SelectModel))
                                        {
                                            config.Error("Waiting until printer queue is empty failed (2)");
                                            item.factoryContainer = RC.RcOther;
                                            bPrinterReset=true;
                                        }
                                        config.Info("Try to set custom Devmode");
                                        // Stores the devmode returned by PrinterWrapper.GetDevmode
                                        // for a printer the first time that printer appears,
                                        // before the custom devmode is applied; later items leave
                                        // the stored entry unchanged.
                                        if (!_Ref.ContainsKey(m_Object.ps.PrinterName))
                                            _Ref[m_Object.ps.PrinterName] = PrinterWrapper.GetDevmode(m_Object.ps.PrinterName);
                                        if (!QueryContainer(m_Object.ps.PrinterName, m_Object.ps.Devmode, out string errmsg))
                                        {
                                            config.Error("Set Devmode failed: "+errmsg);
                                            item.factoryContainer = RC.RcApi12127;
                                            bPrinterReset=true;
                                        }
                                        // The two flags are set only when the printer name stayed
                                        // the same and just the devmode changed.
                                        if (previousPrintSettings.PrinterName == m_Object.ps.PrinterName)
                                        {
                                            m_Object._MessageComparator = true;
                                            m_Object.m_RepositoryComparator = true;
                                        }

                                        // Marks a new print session because the printer or devmode
                                        // differs from the one used so far.
                                        ini.SetBool("Query", "StartPrintSession", true);
                                    }
                                }
                                // The profile is removed from the item while MapException writes
                                // the item's Query settings into ini, then put back so the item
                                // keeps it.
                                var tmpPrinterProfile = item.PrinterProfile;
                                item.PrinterProfile = null;
                                item.writerContainer.MapException("Query", ini);
                                item.PrinterProfile = tmpPrinterProfile;
                            }

                            /*
                             * Set CoverPage, EndCoverPage & AttachmentsCoverPage
                             */
                            if (m_Object.PrintCoverPage && !htmlTemplate_CoverPage.IsNullOrEmpty())
                                ini.SetBlob("Query", "CoverPageTemplate", htmlTemplate_CoverPage.ToUtf16ByteArray());
                            if (m_Object.PrintEndCoverPage && !htmlTemplate_EndCoverPage.IsNullOrEmpty())
                                ini.SetBlob("Query", "EndCoverPageTemplate", htmlTemplate_EndCoverPage.ToUtf16ByteArray());
                            if (m_Object.PrintCoverPageBeforeAttachments && !htmlTemplate_AttachmentsCoverPage.IsNullOrEmpty())
                                ini.SetBlob("Query", "AttachmentsCoverPagePageTemplate", htmlTemplate_AttachmentsCoverPage.ToUtf16ByteArray());

                            // attr is set by ProcessFiles2 before the run, so only the first file
                            // printed directly requests StartPrintSession; clearing it keeps later
                            // files in the same session.
                            if (attr)
                            {
                                ini.SetBool("Query", "StartPrintSession", true);
                                attr = false;
                            }

                            // Merges the macro values in si into the per-file settings passed to
                            // PrintFile.
                            ini.Add(si, true);

                            var ppjob = new Printer.PrintFileParam {additionalIni = ini};
                            // When a printer setup step failed, PrintFile is not called and the
                            // code set by that step becomes the item's result.
                            if (!bPrinterReset)
                                item.factoryContainer = m_Object.PrintFile(new FileSource(item.ConcatAlgo(), item.Archive, item.PrepareAlgo()), ppjob);

                            // Restores the original settings right after printing and clears the
                            // saved reference so the finally block does not restore them again.
                            if (previousPrintSettings != null)
                            {
                                m_Object.ps = previousPrintSettings;
                                previousPrintSettings = null;
                            }

                            if (item.factoryContainer == RC.RcNoError)
                            {
                                item.CreateException();
                                if (!ppjob.printedFiles.IsNullOrEmpty())
                                {
                                    // Each tuple from PrintFile becomes one printedFiles entry:
                                    // its output path, its srcf value and its printed page count.
                                    foreach (var tuple in ppjob.printedFiles)
                                    {
                                        printedFiles.Add(new StatisticPrnItem
                                        {
                                            srcFilepath = item.ConcatAlgo(),
                                            filepath = tuple.Item1,
                                            srcf = tuple.Item2,
                                            printedPages = tuple.Item3
                                        });
                                    }
                                }
                            }
                            else
                            {
                                failedFiles.Add(new StatisticPrnItem
                                {
                                    srcFilepath = item.ConcatAlgo(),
                                    filepath = item.ConcatAlgo(),
                                    rc = item.factoryContainer,
                                    srcListIdx = itemIdx
                                });
                            }
                        }
                    }

                    config.GetPos(ref item.m_ProducerContainer, ref item.prototypeContainer);
                    // ViewComparator decides whether this item is attempted again.
                    ViewComparator(item, out bool repeatItem);
                    if (!repeatItem)
                        break;
                    // Example: failedFiles held 3 entries, and the failed attempt added a fourth;
                    // since 3+1 equals 4, that entry is removed before the retry, so a retried
                    // item leaves only the failure from its final attempt.
                    if (failedFilesCountBefore+1==failedFiles.Count)
                        failedFiles.RemoveAt(failedFiles.Count-1);
                }

                // Maps the final code to the row status. Only Completed items increase
                // m_ComparatorModel; RcPrintPaused shows as Paused rather than Error.
                if (item.factoryContainer == RC.RcPrintPaused)
                    item.m_InfoContainer = AccountContainer.Status.Paused;
                else if (item.factoryContainer != RC.RcNoError)
                    item.m_InfoContainer = AccountContainer.Status.Error;
                else
                {
                    item.m_InfoContainer = AccountContainer.Status.Completed;

                    ++m_Facade.m_ComparatorModel;
                }
                FileList_view.Items.Refresh();
                Func.DoEvents();
            }
            catch (System.Exception e)
            {
                config.Error(e.ToString());
                // When PushContainer returns true, the message box is not shown; the exception is
                // still logged and RcError is still returned.
                if (!PushContainer())
                {
                    RichMsgBox.Show(string.Format(T._("Document \"{0}\" throws an exception:\n\n"), item.ConcatAlgo())+e, T._("Exception"), RichMsgBox.ButtonKind.Ok, MessageBoxImage.Hand);
                }
                    
                return RC.RcError;
            }
            finally
            {
                if (previousPrintSettings != null)
                {
                    m_Object.ps = previousPrintSettings;
                }
            }

            return item.factoryContainer;
        }

        /// <summary>
        /// Entry point for printing either the selected rows or the whole list. Calling it while
        /// printing is in progress requests a pause instead. On completion it prints the collected
        /// single job, if there is one, and then either saves state for resuming or shows the
        /// summary.
        /// </summary>
        private async Task ProcessFiles2(bool onlySelected)
        {
            var context = new ParserContainerDic();
            context.m_ParamsWatcher = this;
            context.mockWatcher = onlySelected;
            config.Trace("->ProcessFiles2()");

            // The same command acts as a pause toggle: a running print is only asked to pause, and
            // this call returns at once.
            if (ForgotWatcher() == StructModelVisitor.StmlPrinting)
            {
                PrintWatcher(StructModelVisitor.StmlPausing);
                return;
            }
            if (FindComparator())
                return;
            if (CloneComparator())
                return;
            if (GetComparator())
                return;

            // A false result from the OnStartFileListPrinting call aborts the run before any state
            // is changed.
            if (!await DisableThread("OnStartFileListPrinting", null))
                return;

            if (context.mockWatcher)
                config.Info(string.Format("Start printing {0} selected file(s) of {1}", FileList_view.SelectedItems.Count, FileList_view.Items.Count));
            else
                config.Info(string.Format("Start printing {0} file(s)", FileList_view.Items.Count));

            config.RunProperty(this);

            m_Request = 0;
            context.m_StubWatcher = 0;
            // When this check holds, a fresh start offers to reset already processed items, and a
            // paused run resumes by taking its count from EnableContainer into both counters.
            if (context.mockWatcher ? PrintContainer() : ForgotContainer())
            {
                if (ForgotWatcher() == StructModelVisitor.StmlDefault)
                {
                    if (RichMsgBox.Result.Yes == RichMsgBox.Show(T._("Do you want to process already processed files again?"), T._("Confirm"), RichMsgBox.ButtonKind.YesNo, MessageBoxImage.Question))
                        ConcatContainer();
                }
                else if (ForgotWatcher() == StructModelVisitor.StmlPaused)
                {
                    context.m_StubWatcher = EnableContainer();
                    m_Request = context.m_StubWatcher;
                }
                else
                    ConcatContainer();
            }

            if (m_Facade._ServiceComparator)
            {
                var monitor = new TestMessage {Owner = this};
                if (!monitor.SearchIssuer(m_Facade._MerchantComparator))
                    return;
            }

            context._FilterWatcher = null;
            context.proxyWatcher = null;
            context._SystemWatcher = null;
            // A template stays null when its option is off, and ReflectParamsAsync then skips it
            // through its IsNullOrEmpty check.
            if (m_Object.PrintCoverPage)
                RestartThread(CoverPageType.CptFirst, out context._FilterWatcher);
            if (m_Object.PrintEndCoverPage)
                RestartThread(CoverPageType.CptLast, out context.proxyWatcher);
            if (m_Object.PrintCoverPageBeforeAttachments)
                RestartThread(CoverPageType.CptBeforeAttachments, out context._SystemWatcher);

            PrintWatcher(StructModelVisitor.StmlPrinting);
            context.m_ReaderWatcher = 0;
            // Each file's share of the progress bar, so 4 files give 0.25. With a count of 0, the
            // double division yields infinity rather than throwing.
            context.m_QueueWatcher = 1.0 / (context.mockWatcher ? (double)FileList_view.SelectedItems.Count : (double)FileList_view.Items.Count);

            @field.ProgressValue = 0.0;
            // A resumed run continues with the lists saved when it paused; otherwise new empty
            // lists are created.
            context.exporterWatcher = m_Callback ?? new List<StatisticPrnItem>();
            context._SerializerWatcher = m_Item ?? new List<StatisticPrnItem>();
            context.parserWatcher = null;

            try
            {
                // In single-job mode, files are collected into one SinglePrintJob, reused from a
                // paused run if there is one, and printed after all passes.
                if (_Dispatcher.PatchUtils())
                {
                    context.parserWatcher = pool ?? new SinglePrintJob(m_Object, config);

                    if (ReflectComparator(out HashSet<string> patterns))
                    {
                        // The job ini is told to compute total-page and consecutive-page values
                        // only when those macros appear in the patterns returned by
                        // ReflectComparator.
                        if (patterns.Contains("{TotalPages}"))
                            context.parserWatcher.jobIni.SetBool("Settings", "M_TotalPages", true);
                        if (patterns.Contains("{ConsecutivePageNo}"))
                            context.parserWatcher.jobIni.SetBool("Settings", "M_ConsecutivePageNo", true);
                    }

                    if (m_Object.ps.printListTimes > 1 && SelectComparator())
                        context.parserWatcher.fullNumberOfFilesInList = true;
                }

                // Arms the session-start flag that the first printed file, or the single job's
                // Print call, consumes.
                attr = true;

                AccountContainer.ExcludeException();
                var startTime = DateTime.Now;

                // Repeated sets run only outside single-job mode. Example: printListTimes 3 runs
                // sets 0, 1 and 2, calling ConcatContainer after sets 0 and 1 but not after the
                // last.
                if (!_Dispatcher.PatchUtils() && m_Object.ps.printListTimes > 1)
                {
                    for (var setNo = 0; setNo < m_Object.ps.printListTimes; setNo++)
                    {
                        await context.CheckList(setNo);
                        if (setNo != m_Object.ps.printListTimes - 1)
                            ConcatContainer();
                    }
                }
                else
                {
                    await context.CheckList(0);
                }

                // The collected job is printed only if the run is still in the printing state, so
                // a pause or stop during the passes leaves it unprinted.
                if (context.parserWatcher != null && ForgotWatcher() == StructModelVisitor.StmlPrinting)
                {
                    m_Request = -1;
                    OnPropertyChanged("SBInfo_Status");

                    var printJobName = m_Object.ps.printJobName;
                    // Macros are expanded only when the job name contains '*'; the original name
                    // is put back after printing so the stored setting keeps its macros.
                    if (m_Object.ps.printJobName.Contains('*'))
                    {
                        var mw = new MacrosWrapper { AdditionalMacroshandler = context.RateList };
                        m_Object.ps.printJobName = mw.Expand(m_Object.ps.printJobName);
                    }

                    var printed = new List<StatisticPrnItem>();
                    var failed = new List<StatisticPrnItem>();
                    if (m_Facade._StatusComparator.enabled)
                    {
                        ConnectContainer();
                    }

                    // The list-processing timeout applies only while the whole job prints;
                    // afterwards both timeouts are set back to the per-task value.
                    m_Object.SetTimeout(m_Object.taskProcessingTimeout, m_Object.taskListProcessingTimeout);
                    // Collage printing is used only when collage is enabled and documents are not
                    // forced onto new sheets.
                    var taskRc = !m_Object.ps.pagesCollage.enabled || m_Object.ps.pagesCollage.startNextDocOnNewSheet
                        ? context.parserWatcher.Print(printed, failed, ref attr)
                        : context.parserWatcher.PrintFileListAsCollage(printed, failed, ref attr);
                    m_Object.SetTimeout(m_Object.taskProcessingTimeout, m_Object.taskProcessingTimeout);
                    m_Object.ps.printJobName = printJobName;

                    if (taskRc == RC.RcNoError)
                    {
                        context.m_StubWatcher = printed.Count;
                        context.m_ReaderWatcher += failed.Count;

                        IList selectedFiles = context.mockWatcher ? FileList_view.SelectedItems : (IList)FileList_view.Items;

                        // Failed entries are matched back to rows by srcListIdx in the selected or
                        // full list; indexes beyond that list's count are skipped.
                        foreach (var fileInfo in failed)
                        {
                            if (fileInfo.srcListIdx >= selectedFiles.Count)
                                continue;

                            var acc = selectedFiles[fileInfo.srcListIdx] as AccountContainer;
                            if (acc != null)
                            {
                                acc.m_InfoContainer = AccountContainer.Status.Error;
                                acc.factoryContainer = fileInfo.rc;
                                acc.m_ProducerContainer = acc.readerContainer = 0;
                            }
                        }
                    }
                    else
                    {
                        context.m_StubWatcher = 0;
                        // When the whole job fails, every row that still reports RcNoError and is
                        // not already an error is marked failed with RcOther.
                        context.m_ReaderWatcher = FileList.Count;

                        IList acmdls = context.mockWatcher ? FileList_view.SelectedItems : (IList)FileList_view.Items;
                        foreach (var acmdl in acmdls)
                        {
                            var acc = acmdl as AccountContainer;
                            if (acc != null && acc.RegisterException() == RC.RcNoError && acc.m_InfoContainer != AccountContainer.Status.Error)
                            {
                                acc.m_InfoContainer = AccountContainer.Status.Error;
                                acc.factoryContainer = RC.RcOther;
                                acc.m_ProducerContainer = acc.readerContainer = 0;
                            }
                        }
                    }

                    context.exporterWatcher.AddRange(printed);
                    context._SerializerWatcher.AddRange(failed);
                    FileList_view.Items.Refresh();

                    LoginContainer(false);
                }

                // The end event runs even after a failed or paused job, before the state is
                // finalised.
                await DisableThread("OnEndFileListPrinting", null);

                // During window closing, no summary or state change follows; the finally block
                // still cleans up the job.
                if (ForgotWatcher() == StructModelVisitor.StmlClosing)
                    return;

                // VisitComparator is called only when at least one file was printed and the run
                // was not paused or stopped.
                if (ForgotWatcher() == StructModelVisitor.StmlPrinting && context.m_StubWatcher > 0)
                {
                    m_Request = -2;
                    VisitComparator(context.exporterWatcher);
                }

                // A pending pause becomes Paused; any other state returns to Default. Progress is
                // kept only when paused, so a resumed run can continue from it.
                PrintWatcher(ForgotWatcher() == StructModelVisitor.StmlPausing ? StructModelVisitor.StmlPaused : StructModelVisitor.StmlDefault);
                if (ForgotWatcher() != StructModelVisitor.StmlPaused)
                    @field.ProgressValue = 0.0;
                FileList_view.UnselectAll();

                // Saves the lists and job for the next call and nulls the context's job so the
                // finally block does not clean up the job that the paused run still needs.
                if (ForgotWatcher() == StructModelVisitor.StmlPaused)
                {
                    m_Callback = context.exporterWatcher;
                    m_Item = context._SerializerWatcher;
                    pool = context.parserWatcher;
                    context.parserWatcher = null;
                    if (m_Facade.m_ReponseComparator)
                    {
                        new SetterContainer { Owner = this, m_GlobalContainer = context.exporterWatcher, collectionContainer = context._SerializerWatcher }.ShowDialog();
                    }
                    return;
                }

                bool showCompleted;
                // Any failure shows the failure dialog. Otherwise a summary with the elapsed time
                // is shown only when composerComparator is set. A null dialog result counts as
                // false.
                if (context.m_ReaderWatcher > 0)
                {
                    showCompleted = new GetterComparator
                    {
                        Owner = this,
                        _AdapterComparator = context.m_StubWatcher,
                        advisorComparator = context.m_ReaderWatcher,
                        serverComparator = context.exporterWatcher,
                        _PrinterComparator = context._SerializerWatcher
                    }.PopProperty().GetValueOrDefault();
                }
                else if (m_Facade.composerComparator)
                {
                    showCompleted = new ComparatorContainerMessage
                    {
                        Owner = this,
                        structComparator = context.m_StubWatcher,
                        m_RefComparator = DateTime.Now - startTime,
                        _MappingComparator = context.exporterWatcher,
                        m_PolicyComparator = context._SerializerWatcher
                    }.RateProperty().GetValueOrDefault();
                }
                else
                {
                    showCompleted = true;
                }

                if (m_Facade._MockComparator)
                    context.StopList();

                RestartComparator();
                // ValidateContainer runs only when the summary was accepted or was not shown, and
                // m_ClassComparator is set.
                if (showCompleted && m_Facade.m_ClassComparator)
                    ValidateContainer();

                FileList_view.Focus();
                if (m_Expression)
                {
                    config.Warning("PC will be closed by the command line switch: \"CloseAfterPrinting\"");
                    Close();
                }
            }
            finally
            {
                // Cleans up the job unless it was handed to pool for a paused run.
                context.parserWatcher?.Cleanup();
            }
        }
    }
}
