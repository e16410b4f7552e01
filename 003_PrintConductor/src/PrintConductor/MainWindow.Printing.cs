/*
 * Drives the main window's printing: it builds the open-file filter, fills the printer box, and
 * runs print jobs over the file list. LaunchTasks is the centre. It checks the cover page, licence
 * and single-job prompts, then calls PrintItems once, or once per set when collating by set.
 * PrintItems sends each row through PrintFl, which uses CheckForConsistency and
 * RepeatThisIteration for missing files and password retries. PcStatus is shared by all of them: a
 * Stop sets Cancelling, and the run then ends Paused, keeping printedFiles, printResults and
 * stoppedSet so the next launch can resume.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shell;
using PrintConductor;
using Utils;
using Utils.Localization;
using TaskProcessor.Communicator;
using static TaskProcessor.Communicator.Printer;
using Microsoft.Win32;

namespace PrintConductor
{
  public partial class MainWindow 
  {
    /// <summary>
    /// Builds the filter once and caches it in openFileFilter. The first entry covers every
    /// supported pattern, followed by one "name (patterns)|patterns|" entry per format and an
    /// any-file entry. If nothing could be built, or an exception was shown, the generic fallback
    /// is cached instead.
    /// </summary>
    private string GetOpenFileFilter()
    {
      if(!string.IsNullOrEmpty(openFileFilter)) return openFileFilter;
      // Called before any localized text below is built.
      printProcessor.SetLanguage();
      try
      {
        List<string> sbs = new List<string>();
        List<string> fext = new List<string>();
        foreach(FileType ft in Enum.GetValues(typeof(FileType)))
        {
          // Unknown types, archive types and types with no entry in FileHelpers get no filter
          // entry.
          if(ft != FileType.Unknown && !FilesInfo.IsArchive(ft) && printProcessor.FileHelpers.ContainsKey(ft))
          {
            FilesInfo.FileFormatDescripion ffd = printProcessor.fileInfo.GetFileDescrByType(ft);
            if(ffd !=  null)
            {
              string sb_exts = "";
              for(int k = 0; k < ffd.exts.Count; k++)
              {
                sb_exts += "*." + ffd.exts[k] + ", ";
                if(printProcessor.Dlls_FilesInfo.ContainsKey(ffd.exts[k])){
                  // Extra extensions listed in Dlls_FilesInfo under this extension are added right
                  // after it inside the same entry.
                  printProcessor.Dlls_FilesInfo[ffd.exts[k]].ForEach((e) => { sb_exts += "*." + e + ", "; });
                }
              }
              sb_exts = sb_exts.RemoveLast();
              // Each entry ends in "|" so that the entries can simply be concatenated; the last
              // trailing "|" is removed after sorting.
              sbs.Add(ffd.name + " (" + sb_exts + ")|" + sb_exts + "|");
              fext.Add(sb_exts + ", ");
            }
          }
        }
        fext.Add("*, ");
        sbs.Add(T._("Любой файл", "") + " (*.*)|*.*");
        // Both lists are sorted, so the any-file entry takes its sorted place among the others
        // rather than staying last.
        fext.Sort();
        string f_arr = string.Concat(fext.ToArray());
        if(f_arr.EndsWith(", ")) f_arr = f_arr.Remove(f_arr.Length - 1, 1);
        sbs.Sort();
        string s_arr = string.Concat(sbs.ToArray());
        if(s_arr.EndsWith("|")) s_arr = s_arr.Remove(s_arr.Length - 1, 1);
        
        if(!string.IsNullOrEmpty(f_arr))
        {
          // The combined supported-formats entry is put in front of the sorted per-format entries.
          openFileFilter = T._("Поддерживаемые форматы", "") + " ("+f_arr+")|" + f_arr + "|"+s_arr;
        }
      }
      catch(Exception e)
      {
        StyledMessageBox.Show(e.Message, "", StyledMessageBox.ButtonKind.OK, MessageBoxImage.Asterisk);
      }
      if(string.IsNullOrEmpty(openFileFilter))
      {
        openFileFilter = T._("Файлы печати", "") + " (*)|*";
      }
      return openFileFilter;
    }

    /// <summary>
    /// Refills the printer box. It selects sel_pcf if that printer is installed, otherwise the
    /// system default. With no printers it warns and returns rc_NoPrintersFound, leaving the box
    /// empty.
    /// </summary>
    private ERetcode LoadPrinterList(string sel_pcf)
    {
      SelectPrinter_cbx.Items.Clear();
      List<string> list = PrinterWrapper.GetInstalledPrinters();
      if(list.IsNullOrEmpty())
      {
        AlertNoPrinters();
        return ERetcode.rc_NoPrintersFound;
      }
      // A saved printer that is no longer installed falls back to the default printer.
      if(!list.Contains(sel_pcf)) sel_pcf = null;
      string defOrderPrinter = string.IsNullOrEmpty(sel_pcf) ? PrinterWrapper.GetDefaultPrinter() : sel_pcf;
      foreach(string pItem in list)
      {
        ComboBoxItem newItem = new ComboBoxItem() { Content = pItem, Tag = "" };
        int ind = SelectPrinter_cbx.Items.Add(newItem);
        // If no installed name equals the chosen printer, no item is selected.
        if(pItem == defOrderPrinter) SelectPrinter_cbx.SelectedIndex = ind;
      }
      return ERetcode.rc_Ok;
    }

    private void FilterComboChanged(object s, SelectionChangedEventArgs e)
    {
      OnPropertyChanged("FilesNumStatusBar");
    }

    private void SelectPrinterCBChanged(object s, SelectionChangedEventArgs e)
    {
      // LoadPrinterList empties the box first (FinalizeIni, after new settings): no item is selected then.
      string pName = ((s as ComboBox).SelectedItem as ComboBoxItem)?.Content as string;
      // A new printer resets duplex mode and first-page tray on every row with separate settings
      // to the current run settings; the list is redrawn only if at least one row changed.
      if(!string.IsNullOrEmpty(pName))
      {
        printProcessor.settings.PrinterName = pName;
        log.Log("PRINTER SELECTED: " + pName + " [pf]");
        bool atLstOneSet = false;
        foreach(FileEntry fi in FileList.Items)
        {
          if(fi.HasSeparateSettings)
          {
            fi.ItemDuplexMode = printProcessor.settings.duplexMode;
            fi.ItemSourceTrayId = printProcessor.settings.firstPageSourceTrayId;
            atLstOneSet = true;
          }
        }
        if(atLstOneSet) FileList.Items.Refresh();
      }
    }

    /// <summary>
    /// The message depends on whether the print spooler is running: one says no printer is
    /// installed, the other says the print service is stopped.
    /// </summary>
    private void AlertNoPrinters()
    {
      if(PrinterWrapper.IsPrinterSpoolerRunning())
      {
        StyledMessageBox.Show(string.Format(T._("Ни одного принтера не установлено! Для работы Print Conductor'а требуется, чтобы хотя бы один принтер был установлен в системе.\n\nЕсли у вас все драйверы принтеров установлены и у вас по-прежнему возникает эта ошибка, попробуйте работать в {0} режиме!", ""), "administrator"), T._("Ни одного принтера не обнаружено", ""), StyledMessageBox.ButtonKind.OK, MessageBoxImage.Asterisk);
      }
      else
      {
        StyledMessageBox.Show(T._("Сервис печати НЕ работает. Мы НЕ можем обнаружить принтеры, пока сервис печати не будет запущен. Пожалуйста, запустите сервис печати, чтобы продолжить работу с Print Conductor!<br><br>Если вы считаете, что это ошибка, попробуйте работать в administrator режиме. Обычно это помогает.", ""), T._("Ни одного принтера не обнаружено", ""), StyledMessageBox.ButtonKind.OK, MessageBoxImage.Asterisk);
      }
    }

    /// <summary>
    /// Only file rows open the dialog. On OK, every other selected row gets its own clone of the
    /// edited row's settings, so later edits to one row do not change the others.
    /// </summary>
    private void ItemSeparateSettingsClicked(FileEntry fe)
    {
      if(fe.ItemType != FileEntry.ListItemType.File) return;

      ItemSeparateSettings_Dialog sls = new ItemSeparateSettings_Dialog(fe) { Owner = this };
      if(sls.ShowDialog() == true)
      {
        foreach(FileEntry fi in FileList.SelectedItems)
        {
          if(fi != fe) fi.separateSettings = fe.separateSettings.Clone();
        }
        FileList.Items.Refresh();
      }
    }

    /// <summary>
    /// True means the run may go on, despite the name. When the window is not Idle (a resume), it
    /// returns true without a dialog. From 300 successful prints it shows the commercial-use
    /// dialog, below that the nag screen; a closed dialog (null) counts as false.
    /// </summary>
    private bool NoLicense()
    {
      if(PcStatus != GlobalStatus.Idle)
        return true;
      if(Properties.Settings.Default.GlobalCounterOk >= 300)
      {
        bool? dlgr = new SuspectCommercialUsingDialog(Properties.Settings.Default.GlobalCounterOk) { Owner = this }.ShowDialog();
        return (!dlgr.HasValue) ? false : dlgr.Value;
      }
      else
      {
        bool? dlgr = new NagScreenDialog() { Owner = this }.ShowDialog();
        return (!dlgr.HasValue) ? false : dlgr.Value;
      }
    }

    private bool NoCover_eml()
    {
      // Asks only when folder cover pages are on, the list holds at least one file, and none has
      // the eml extension. Any answer except Cancel turns folder cover pages off for this and
      // later runs and returns false; Cancel returns true, which stops the launch.
      if(printProcessor.PrintFolderCoverPage && ItemContainFile(null) && !ItemContainFile("eml"))
      {
        if(StyledMessageBox.Show(T._("Титульный лист текущей задачи печати может некорректно обработать пакет документов со сжатыми вложениями!", ""), T._("Внимание!", ""), T._("Напечатать без титульного листа", ""), StyledMessageBox.ButtonKind.CustomButtonCancel, MessageBoxImage.Question) != StyledMessageBox.Result.Cancel)
        {
          printProcessor.PrintFolderCoverPage = false;
        }
        else
        {
          return true;
        }
      }

      return false;
    }

    /// <summary>The set a by-set run was stopped in, where its resume goes on.</summary>
    int stoppedSet;

    /// <summary>
    /// A second launch while Processing only requests a stop. A launch while Paused resumes:
    /// completed rows are skipped, and a by-set run restarts at stoppedSet.
    /// </summary>
    private void LaunchTasks(bool selected_only)
    {
      if(PcStatus == GlobalStatus.Processing)
      {
        PcStatus = GlobalStatus.Cancelling;
        return;
      }

      if(NoCover_eml())
        return; // printing without the cover page has been declined

      if(!NoLicense())
        return; // the nagscreen has been dismissed
      
      // The confirmation, licence, cover-page and estimation prompts all come before the try
      // block, so returning there needs no cleanup.
      BuildConfsLst();

      if(selected_only)
        log.Info(string.Format("Запуск {0} задач(и) из {1}", FileList.SelectedItems.Count, FileList.Items.Count));
      else
        log.Info(string.Format("Запуск {0} задач(и)", FileList.Items.Count));
      log.BeginExtendedRecord();
      
      printingItemIndex = 0;

      int bprnCnt = 0;
      // In single-job mode a fresh start needs confirmation. A resume counts the completed rows as
      // already printed and sets printingItemIndex to that count.
      if(IsSingleJobMode())
      {
        if(PcStatus == GlobalStatus.Idle)
        {
          if(StyledMessageBox.Result.Yes == StyledMessageBox.Show(T._("Включен режим печати нескольких файлов за одно задание. Продолжить?", ""), T._("Подтверждение", ""), StyledMessageBox.ButtonKind.YesNo, MessageBoxImage.Question))
          {
            ResetFileStatuses();
          }
          else return; // the run is declined
        }
        else if(PcStatus == GlobalStatus.Paused)
        {// resume
          bprnCnt = CountCompletedEntries();
          printingItemIndex = bprnCnt;
        }
        else ResetFileStatuses();
      }
      // The loop below skips completed rows so that a resumed run goes on where it stopped; a
      // fresh start prints every row again.
      else if(PcStatus == GlobalStatus.Idle)
        ResetFileStatuses();

      if(showPrintEstimationDialog)
      {
        if(!new PrintEstimationDialog() { Owner = this, si_sep = separateColorCounts }.ShowModal()) return;
      }

      double deltaProgress;
      GetCoverPageContent(out var coverPage);
      TaskbarItemInfo.ProgressValue = 0;
      // The lists kept when a run paused are taken up again, so a resumed run adds to the same
      // totals.
      List<Tuple<string /*fullpath*/, FileType, int /*page_cnt*/>> printedFiles = this.printedFiles ?? new List<Tuple<string /*fullpath*/, FileType, int /*page_cnt*/>>();
      List<Tuple<string /*fullpath */, ERetcode>> printErrors = this.printResults ?? new List<Tuple<string /*fullpath */, ERetcode>>();
      SinglePrintJob sp_job = null;
      bool resuming = PcStatus == GlobalStatus.Paused;
      PcStatus = GlobalStatus.Processing;
      int cnt_failed = 0;
      // Each visited item adds an equal share to the taskbar progress; with 4 rows each step is
      // 0.25.
      deltaProgress = 1.0 / (selected_only ? FileList.SelectedItems.Count : FileList.Items.Count);
      try
      {

      // Collated by set, the run's copies are whole sets: a row's own copies count per set
      // (FileEntry_SeparateSettings.CopiesPerSet); 0 when the run is not repeated by set.
      int setCopies = printProcessor.settings.collationMode == CollationMode.BySetOfDocuments && printProcessor.settings.copyCount > 1 ? printProcessor.settings.copyCount : 0;
      // tpData is set from the run settings before the single job is created; in this mode PrintFl
      // only adds files to sp_job.
      if(printProcessor.settings.singleJob)
      {
        // The single job takes the run's attachments, collation, copies and cover-page mode from
        // tpData.
        WorkerCfg s = printProcessor.settings;
        printProcessor.tpData = new TpData { printAttachments = s.printAttachments, collationMode = s.collationMode, numCopies = s.copyCount, coverPageMode = s.coverPageMode };
        sp_job = new SinglePrintJob(printProcessor);
      }
      // Lets the first file printed in the run carry the ignore_eml_lock flag; PrintFl clears it
      // after one use, and SinglePrintJob.Print gets it by ref.
      ignoreEmlLock = true;

      // Cancelled rows count neither as printed nor as failed.
      void PrintAndCount(FileEntry fecs)
      {
        ERetcode rc = PrintFl(fecs, printedFiles, printErrors, coverPage, sp_job, setCopies);
        if(rc == ERetcode.rc_Ok) bprnCnt++;
        else if(rc != ERetcode.rc_Cancel) cnt_failed++;
      }

      // One pass over the list: completed items are skipped, so a resumed run goes on where it
      // stopped; a pause row asks whether to go on; a new folder gets its cover page first.
      void PrintItems()
      {
        FileEntry fileEntryPrev = null;

        // The items are copied to a list first, so rows changed while DoEvents runs do not affect
        // this pass.
        List<object> items = (selected_only ? FileList.SelectedItems.Cast<object>() : FileList.Items.Cast<object>()).ToList();
        foreach (Object item in items) {
          // Progress advances for every item, including skipped completed rows.
          TaskbarItemInfo.ProgressValue += deltaProgress;

          FileEntry fileEntry = item as FileEntry;
          if (fileEntry != null) {
            if (fileEntry.status == FileEntry.Status.Completed)
              continue;

            // The check runs at 300, 400, 500 and so on. GlobalCounterOk only grows on success, so
            // after a failure the dialog shows again before the next file while the count stays on
            // a multiple of 100.
            if (GlobalCounterOk >= 300 && GlobalCounterOk % 100 == 0) {
              UpdateCaptionResources();
              // A "no" ends the run, as Stop does.
              if (new SuspectCommercialUsingDialog(GlobalCounterOk) { Owner = this }.ShowDialog() != true) {
                PcStatus = GlobalStatus.Cancelling;
                return;
              }
            }

            FileList.ScrollIntoView(fileEntry);

            if (fileEntry.IsPause) {
              // printingItemIndex is -3 while the pause dialog is open, so the status bar shows
              // the pause; the real index is restored afterwards.
              Int32 sindex = printingItemIndex;
              printingItemIndex = -3;

              OnPropertyChanged("SBInfo_Status");

              StyledMessageBox.Result result = StyledMessageBox.Show(T._("PCLのファイルPCL.PJLは、エミュレーターでの使用のみを意図しています。"), T._("印刷をやめる"), T._("ようこそ"), StyledMessageBox.ButtonKind.CustomButtonClose, MessageBoxImage.Information);

              printingItemIndex = sindex;

              // The pause row is marked Completed before the answer is checked, so a resumed run
              // goes past it. Only the custom button continues the run.
              fileEntry.status = FileEntry.Status.Completed;
              if (result != StyledMessageBox.Result.CustomButton) {
                PcStatus = GlobalStatus.Cancelling;
                return;
              }
              continue;
            }

            PcStatus = GlobalStatus.Processing;

            // Lets the UI handle input such as a Stop click, which sets Cancelling before the next
            // row.
            DispatcherHelper.DoEvents();

            if (printProcessor.PrintFolderCoverPage) {
              // A cover page is printed for the first row of a pass and whenever Path differs from
              // the previous printed row's, ignoring case. fileEntryPrev is reset each pass, so
              // every set gets its cover pages again.
              if (fileEntryPrev == null || !fileEntry.Path.Equals(fileEntryPrev.Path, StringComparison.InvariantCultureIgnoreCase)) {
                PrintFolderCoverPage(fileEntry, printedFiles);
              }
            }

            PrintAndCount(fileEntry);

            // Checked after each file, so a stop takes effect between files, not within one.
            if (PcStatus == GlobalStatus.Terminating)
              return;
            if (PcStatus == GlobalStatus.Cancelling)
              return;

            fileEntryPrev = fileEntry;
          }
          // Runs for skipped and non-file items too, but not when the pass returns early.
          printingItemIndex++;
        }
      }

      FileEntry.StopPagesActivity();
      DateTime job_start = DateTime.Now;
      // Collation by set of documents prints the whole list once per copy with copies forced to 1,
      // re-buffering between passes but not after the last; the original count is put back
      // afterwards. A resumed run goes on from the set where Stop came. A single job repeats the
      // set itself (SinglePrintJob.Print).
      if(sp_job == null && printProcessor.settings.collationMode == CollationMode.BySetOfDocuments && printProcessor.settings.copyCount > 1)
      {
        int copies_tmp = printProcessor.settings.copyCount;
        printProcessor.settings.copyCount = 1;
        // Example: with copyCount 3, passes 0, 1 and 2 print with copyCount 1, and statuses are
        // reset after passes 0 and 1 only. If Stop comes in pass 1, stoppedSet becomes 1, and a
        // resume repeats pass 1 while skipping its completed rows.
        for(int i1 = resuming ? stoppedSet : 0; i1 < copies_tmp; i1++)
        {
          PrintItems();
          // Stop (or closing) ends the run, not only the current pass.
          if(IsCancelling())
          {
            stoppedSet = i1;
            break;
          }
          if(i1 != (copies_tmp - 1))
            ResetFileStatuses();
        }
        // Restored even when the loop stopped early, so the saved settings keep the user's count.
        printProcessor.settings.copyCount = copies_tmp;
      }
      else
      {
        PrintItems();
      }
      
      // The single job prints everything collected in one call. If it fails, every row is counted
      // as failed, none as printed, and all statuses are reset.
      if(sp_job != null)
      {
        printingItemIndex = -1;
        OnPropertyChanged("SBInfo_Status");
        if(sp_job.Print(printedFiles, printErrors, ref ignoreEmlLock) != ERetcode.rc_Ok)
        {
          bprnCnt = 0;
          cnt_failed = files.Count;
          ResetFileStatuses();
        }
        SetItemProgressVisible(false);
      }

      // The finish handling runs only for a run that was neither stopped nor cancelled and printed
      // at least one file; printingItemIndex -2 marks this stage.
      if(PcStatus == GlobalStatus.Processing && bprnCnt > 0)
      {
        printingItemIndex = -2;
        HandlePrintFinish(printedFiles);
      }

      // A cancelled run becomes Paused and keeps its taskbar progress; any other end, including
      // Terminating, returns to Idle.
      PcStatus = (PcStatus == GlobalStatus.Cancelling) ? GlobalStatus.Paused : GlobalStatus.Idle;
      if(PcStatus != GlobalStatus.Paused)
        TaskbarItemInfo.ProgressValue = 0;
      FileList.UnselectAll();

      // A paused run keeps its result lists for the resume and shows no statistics.
      if(PcStatus == GlobalStatus.Paused)
      {
        this.printedFiles = printedFiles;
        this.printResults = printErrors;
        return;
      }

      bool do_next = false;
      // Failures always show the error statistics. A clean run shows the success statistics only
      // if that option is on; its time counts from job_start, after the start prompts. Printed
      // rows are removed only when the dialog returns true and removal is enabled.
      if(cnt_failed > 0)
      {
        bool? dlgr = new StatisticError() { Owner = this, printedOk = bprnCnt, printedErr = cnt_failed, printedFiles = printedFiles, printErrors = printErrors }.ShowDialog();
        do_next = (!dlgr.HasValue) ? false : dlgr.Value;
      }
      else if(showStatisticsAfterRun)
      {
        bool? dlgr = new StatistisSuccess() { Owner = this, printedOk = bprnCnt, timeSpent = DateTime.Now - job_start, printedFiles = printedFiles, printErrors = printErrors }.ShowDialog();
        do_next = (!dlgr.HasValue) ? false : dlgr.Value;
      }

      if(do_next && removePrintedItemsFromTheList) RemovePrintedItemsFromLst();

      }
      finally
      {
        // Runs for every exit from the try block, including the early returns on pause or cancel,
        // so the single job is always cleaned up.
        if(sp_job != null) sp_job.Cleanup();
      }
    }

    private bool IsSingleJobMode()
    {
      return printProcessor.settings.singleJob;
    }

    /// <summary>
    /// True when the list holds a file, or with an extension given, a file of that extension.
    /// </summary>
    private bool ItemContainFile(string ext)
    {
      // Pause rows are ignored. The extension is compared without its dot and ignoring case, so
      // "a.EML" matches "eml".
      foreach(FileEntry fe in files)
      {
        if(fe.IsPause) continue;
        if(ext == null || string.Equals(LongPath.GetExtension(fe.Fullpath).TrimStart('.'), ext, StringComparison.OrdinalIgnoreCase))
          return true;
      }
      return false;
    }

    /// <summary>
    /// Empties confsList and chosenConf, then sets chosenConf to "si.si" only if a section under
    /// "confs" has that text after the position IndexOfNth gives for the second "@"; the search
    /// stops at the first match.
    /// </summary>
    private void BuildConfsLst()
    {
      confsList.Clear();
      chosenConf = "";
      List<string> sect_all = settings.EnumSections("confs");
      
      if(!sect_all.IsNullOrEmpty())
      {
        sect_all.Sort();
        foreach(string all_s in sect_all)
        {
          int pInd = all_s.IndexOfNth("@", 2)+1;
          string ccs = all_s.Substring(pInd);
          if(ccs == "si.si")
          {
            chosenConf = ccs;
            return;
          }
        }
      }
    }

    /// <summary>
    /// Prints one row and sets its status from the result: Ok makes it Completed and raises
    /// GlobalCounterOk, Cancel makes it Paused, any other code makes it Error. An exception is
    /// shown and returns rc_Error without changing the status.
    /// </summary>
    private ERetcode PrintFl(FileEntry fecs, List<Tuple<string, FileType, int>> printedFiles, List<Tuple<string, ERetcode>> printErrors, string coverPage, SinglePrintJob sp_job, int setCopies)
    {
      fecs.rc = ERetcode.rc_PrintError;

      try
      {
        fecs.status = FileEntry.Status.Running;
        // Redraws and pumps UI events so the row shows as Running before a possibly long print
        // call.
        FileList.Items.Refresh();
        DispatcherHelper.DoEvents();
        log.PrintStart(fecs);
        bool repeat;
        do
        { // retry the printing if password-protected archive processed failed without password
          // pos0 and pos1 mark where this file's log output begins and ends; they are taken again
          // on each retry.
          log.GetPos(ref fecs.pos0, ref fecs.logFileTime);
          if(CheckForConsistency(fecs))
          {
            if(sp_job != null)
            {
              // In single-job mode the file is only queued. Its row settings go as an ini section
              // holding setCopies, or null when the row has none; errors are reported later by
              // sp_job.Print.
              fecs.rc = sp_job.AddFile(fecs.Fullpath, fecs.Archive, coverPage, fecs.separateSettings?.ToIniFile(SinglePrintJob.MAIL_INFO_SECTION, setCopies));
            }
            else
            {
              IniFile ini_sett = new IniFile();
              if(fecs.HasSeparateSettings)
                fecs.separateSettings.AddToIniFile("params", ini_sett, setCopies);
              
              // The cover page goes to the printer as UTF-16 bytes, only when cover pages are on
              // and there is content.
              if(printProcessor.PrintCoverPage && !string.IsNullOrEmpty(coverPage))
                ini_sett.SetBlob("params", "prn_cover_page", coverPage.ToUtf16ByteArray());

              if(ignoreEmlLock)
              {
                ini_sett.SetBool("params", "ignore_eml_lock", true, 0);
                ignoreEmlLock = false;
              }
              PrintFileParam pfp = new PrintFileParam() { additionalIni = ini_sett };
              fecs.rc = printProcessor.PrintFile(fecs.Fullpath, fecs.Archive, pfp);
              if(fecs.rc == ERetcode.rc_Ok)
              {
                // Only a successful call adds the files reported by the print call; a failure adds
                // one error entry for this path.
                if(pfp.printedFiles != null && !pfp.printedFiles.IsNullOrEmpty())
                  printedFiles.AddRange(pfp.printedFiles);
              }
              else
              {
                printErrors.Add(new Tuple<string, ERetcode>(fecs.Fullpath, fecs.rc));
              }
            }
          }
          log.GetPos(ref fecs.pos1, ref fecs.logFileTime);

          // analyze is there any need to repeat the iteration
          RepeatThisIteration(fecs, out repeat);
        } while(repeat);

        switch(fecs.rc)
        {
          case ERetcode.rc_Ok:
          {
            fecs.status = FileEntry.Status.Completed;
            GlobalCounterOk++;
            break;
          }
          case ERetcode.rc_Cancel:
          {
            fecs.status = FileEntry.Status.Paused;
            break;
          }
          default:
          {
            fecs.status = FileEntry.Status.Error;
            break;
          }
        }
        FileList.Items.Refresh();
        DispatcherHelper.DoEvents();
      }
      catch(Exception e)
      {
        StyledMessageBox.Show(e.Message, "ERROR", StyledMessageBox.ButtonKind.OK, MessageBoxImage.Error);
        return ERetcode.rc_Error;
      }
      return fecs.rc;
    }

    /// <summary>
    /// Returns false when the row must not be printed, having already set its rc. Only plain files
    /// are checked; rows inside an archive, or every row when SkipMissingFiles is on, go on to the
    /// print call.
    /// </summary>
    private bool CheckForConsistency(FileEntry fe)
    {
      if(!SkipMissingFiles && string.IsNullOrEmpty(fe.Archive) && !Func.FileExists(fe.Fullpath))
      {
        FileNotFoundDialog dlg = new FileNotFoundDialog() { Owner = this, Filepath = fe.Fullpath };
        dlg.ShowDialog();
        switch(dlg.Res)
        {
          // Close stops the whole run and marks the row cancelled.
          case FileNotFoundDialog.Result.Close:
          {
            PcStatus = GlobalStatus.Cancelling;
            fe.rc = ERetcode.rc_Cancel;
            return false;
          }
          case FileNotFoundDialog.Result.TryAnotherFilepath:
          {
            // The new path is used without being checked again.
            fe.Reset(dlg.Filepath);
            return true;
          }
        }
        // Any other dialog answer skips the file as not found.
        log.Error("File not found: \"" + fe.Fullpath + "\"");
        fe.rc = ERetcode.rc_FileNotFound;
        return false;
      }
      return true;
    }

    /// <summary>
    /// Asks only on a password error, and only when SkipPasswordProtectedFiles is off. Close
    /// cancels the run. Skip leaves the error code, so the row ends as Error. TryAgain with a
    /// non-empty password requests a retry.
    /// </summary>
    private void RepeatThisIteration(FileEntry fi, out bool repeat)
    {
      repeat = false;
      if(!SkipPasswordProtectedFiles)
      {
        if(fi.rc == ERetcode.rc_IncorrectPassword || fi.rc == ERetcode.rc_NeedsPassword)
        {
          FilePasswordProtectedDialog dlg = new FilePasswordProtectedDialog() { Owner = this, Filepath = fi.Fullpath };
          dlg.ShowDialog();
          switch(dlg.Res)
          {
            case FilePasswordProtectedDialog.Result.Close:
            {
              PcStatus = GlobalStatus.Cancelling;
              fi.rc = ERetcode.rc_Cancel;
              break;
            }
            case FilePasswordProtectedDialog.Result.Skip:
            {
              break;
            }
            case FilePasswordProtectedDialog.Result.TryAgain:
            {
              if(!string.IsNullOrEmpty(dlg.Password))
              {
                if(printProcessor.srcPwd == null) printProcessor.srcPwd = new List<string>();
                // The password is added once to printProcessor.srcPwd, which outlives this file,
                // and empty entries are dropped before the retry. An empty password gives no
                // retry.
                if(!printProcessor.srcPwd.Contains(dlg.Password)) printProcessor.srcPwd.Add(dlg.Password);
                printProcessor.srcPwd = printProcessor.srcPwd.Where(item => !string.IsNullOrEmpty(item)).ToList();
                repeat = true;
              }
              break;
            }
          }
        }
      }
    }
  }
}
