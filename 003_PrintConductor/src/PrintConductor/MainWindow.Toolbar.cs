/*
 * Runs the main window's toolbar and command actions. It adds files through a file dialog, a
 * folder browser or a clipboard paste, saves and loads list files, and starts printing. It also
 * opens printer properties, the settings dialogs, the INI editors and the log viewers. The file,
 * folder and paste paths each collect paths and pass them to LoadFilesOrFolders, and they call
 * ShowFileList only when at least one entry was added. Before the raw INI file editor opens,
 * settings are saved to disk; on OK they are reloaded, saved again and passed to FinalizeIni.
 * Read-only properties supply status-bar, button and tooltip text, worked out from FileList,
 * PcStatus, printingItemIndex and IsShortView each time they are read.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Microsoft.Windows.Shell;
using Utils;
using static Utils.Func;
using T = Utils.Localization.T;

namespace PrintConductor
{
    /// <summary>
    /// The printing window, list of files and buttons
    /// </summary>
    public partial class MainWindow : INotifyPropertyChanged
    {
        internal void UpdateCaptionResources()
        {
            // The "mkzs9dVPa" resource is pointed at the btn-normal-template DataTemplate, and two
            // visibility resources are set to opposite values, so anything bound to these keys
            // updates together.
            Resources["mkzs9dVPa"] = Resources["btn-normal-template"] as DataTemplate;
            Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(6864)] = System.Windows.Visibility.Visible;
            Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(6928)] = System.Windows.Visibility.Collapsed;

            // Pending dispatcher work is processed so the visual tree reflects the resource
            // changes before it is searched for the named TextBlock.
            DispatcherHelper.DoEvents();

            TextBlock fimor = (TextBlock)Func.FindChild(this, node => node.GetType() == typeof(TextBlock) && 
                ((TextBlock)node).Name == qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(6980));
            // If no TextBlock with that name is in the tree, the method stops and nothing else
            // changes.
            if (fimor == null)
                return;
            fimor.Text = T._("404.png");
            // At 300 or more (for example 300) the text gets a hand cursor and an underline and
            // takes mouse input inside the window chrome. At 299 it gets an arrow cursor, no
            // decoration and no hit testing, so clicks there act on the caption area.
            if (GlobalCounterOk >= 300)
            {
                fimor.Cursor = Cursors.Hand;
                fimor.TextDecorations = TextDecorations.Underline;
                // Without this, an element in the WindowChrome caption area does not receive mouse
                // clicks.
                WindowChrome.SetIsHitTestVisibleInChrome(fimor, true);
            }
            else
            {
                fimor.Cursor = Cursors.Arrow;
                fimor.TextDecorations = null;
                WindowChrome.SetIsHitTestVisibleInChrome(fimor, false);
            }
        }

        /// <summary>
        /// Shows or hides the item progress bar and its text as a pair. Collapsed also removes both
        /// from layout, so they take no space when hidden.
        /// </summary>
        internal void SetItemProgressVisible(bool visible)
        {
            if (visible)
            {
                ItemProgress_prg.Visibility = Visibility.Visible;
                ItemProgress_txt.Visibility = Visibility.Visible;
            }
            else
            {
                ItemProgress_prg.Visibility = Visibility.Collapsed;
                ItemProgress_txt.Visibility = Visibility.Collapsed;
            }
        }

        private void AddFiles_Click(object sender, RoutedEventArgs e)
        {
            // Multiselect allows several files to be picked at once. With CheckFileExists false,
            // the dialog also returns names it cannot find on disk.
            Microsoft.Win32.OpenFileDialog dialog = new Microsoft.Win32.OpenFileDialog
            {
                Multiselect = true,
                Title = T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7030), qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7060)),
                Filter = GetOpenFileFilter(),
                CheckFileExists = false
            };
            // The folder remembered from the last add is reused as the start folder when it is
            // set.
            if (!AddDocuments_Folder.IsNullOrEmpty())
                dialog.InitialDirectory = AddDocuments_Folder;
            if (dialog.ShowDialog() == false)
                return;

            log.Details(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7104));
            // InitialDirectory is stored back so the next open of this dialog starts from the same
            // value.
            AddDocuments_Folder = dialog.InitialDirectory;
            List<string> files = new List<string>();
            // Each selected name goes through Win32.GetLongPathName before it is queued for
            // loading.
            foreach (string name in dialog.FileNames)
                files.Add(Win32.GetLongPathName(name));
            // The file dialog loads in Files mode with no masks and a zero final argument, unlike
            // the folder path.
            int added = LoadFilesOrFolders<string>(FilesOrFoldersToLoad.Files, files, null, 0);
            // ShowFileList scrolls to the last item, so it is called only when at least one entry
            // was added.
            if (added > 0)
            {
                ShowFileList();
                log.Log(string.Format(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7162), added));
            }
        }

        private void AddFolder_Click(object sender, RoutedEventArgs e)
        {
            string filter = CustomFileTypesFilter;
            string folder;
            // The filter string is passed by ref, so the folder dialog can hand back an edited
            // mask list. It is stored only when the dialog returns true.
            if (Win32.BrowseForFolderDialog(this.GetWindowHandle(), out folder, GetOpenFileFilter(), ref filter,
                T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7246)), AddFolders_Folder,
                T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7286)),
                T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7310))))
            {
                log.Details(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7332));
                AddFolders_Folder = folder;
                CustomFileTypesFilter = filter;
                // The mask list is split on ';' and trimmed, so "*.pdf; *.docx" becomes "*.pdf"
                // and "*.docx".
                List<string> masks = CustomFileTypesFilter.Split(';').Select(s => s.Trim()).ToList();
                // The chosen folder is the single root, in Folder mode, with the masks and the
                // length of the folder path as the last argument.
                int added = LoadFilesOrFolders<string>(FilesOrFoldersToLoad.Folder, new[] { folder }, masks, folder.Length);
                if (added > 0)
                {
                    ShowFileList();
                    log.Log(string.Format(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7392), added));
                }
            }
        }

        /// <summary>
        /// The list is rebound to files, scrolled to its last item and the status set to Idle.
        /// Items[Count - 1] requires a non-empty list, which every caller here ensures first.
        /// </summary>
        private void ShowFileList()
        {
            FileList.DataContext = files;
            FileList.ScrollIntoView(FileList.Items[FileList.Items.Count - 1]);
            PcStatus = GlobalStatus.Idle;
        }

        /// <summary>
        /// Checks run in order: installed printers, then a non-empty list, then the printer name.
        /// Only the first two stop the start.
        /// </summary>
        private void StartButton_btn_Click(object sender, RoutedEventArgs e)
        {
            if (!PrinterWrapper.HasInstalledPrinters())
            {
                AlertNoPrinters();
                return;
            }
            if (FileList.Items.Count == 0)
            {
                StyledMessageBox.Show(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7478) + T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7494)) +
                    qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7544) + T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7566)),
                    qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7772), StyledMessageBox.ButtonKind.OK, MessageBoxImage.Asterisk);
                return;
            }
            // When the combo box text differs from the printer in the processor settings, a debug
            // line and an error are logged, but printing still launches.
            if (SelectPrinter_cbx.Text != printProcessor.settings.PrinterName)
            {
                log.Debug(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7798) + SelectPrinter_cbx.Text + qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7816) +
                    printProcessor.settings.PrinterName + qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7844));
                log.Error(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7852));
            }
            log.Details(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7890));
            LaunchTasks(false);
        }

        private void About_Click(object sender, RoutedEventArgs e)
        {
            new AboutDialog { Owner = this }.ShowDialog();
        }

        private void PrinterProperties_btn_Click(object sender, RoutedEventArgs e)
        {
            bool failed;
            string error;
            byte[] devMode;
            // The properties dialog is opened for the printer shown in the combo box. It reports
            // failure, an error text and the resulting DEVMODE bytes through out parameters.
            bool changed = PrinterWrapper.PrinterPropertiesDialog(this.GetWindowHandle(), SelectPrinter_cbx.Text, out failed, out error, out devMode);
            // On failure the error is logged and the stored DEVMODE is left as it was.
            if (failed)
            {
                log.Error(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7958) + error + qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(1852));
                return;
            }
            if (changed)
            {
                log.Details(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8038));
                // The new DEVMODE is stored first. It is then applied as the default for
                // settings.PrinterName only when it is non-empty, and a failure there is logged,
                // not raised.
                printProcessor.settings.PrinterDevmode = devMode;
                if (!printProcessor.settings.PrinterDevmode.IsNullOrEmpty() &&
                    !PrinterWrapper.SetSettingsAsDefault(printProcessor.settings.PrinterName, printProcessor.settings.PrinterDevmode, out error))
                {
                    log.Error(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(6018) + error + qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(1852));
                }
            }
        }

        private void Settings_btn_Click(object sender, RoutedEventArgs e)
        {
            // FinalizeIni runs only when the settings dialog closes with OK.
            if (new SettingsDialog { Owner = this }.ShowDialog() == true)
            {
                log.Details(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8136));
                FinalizeIni();
            }
        }

        private void EditIniFile_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            EditIniFileDialog dialog = new EditIniFileDialog(settings.FilePath) { Owner = this };
            app.SetWindowStyle(dialog, Utils.Styles.WindowChrome_Style.WindowKind.ResizeableDialog);
            dialog.frman.BeforeInitializeComponent = SetDialogStyle;
            // Saving before the dialog opens means the editor shows the file with the current
            // in-memory settings. After OK, the edited file is loaded, saved and finalized.
            settings.Save();
            if (dialog.ShowDialog() == true)
            {
                log.Details(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8236));
                LoadSettings();
                settings.Save();
                FinalizeIni();
            }
        }

        private void EditSettings_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            // Install-time defaults are built alongside the current values so the dialog can show
            // both sets side by side.
            IniSettings defaults = settings.GetInstallTimeDefaultIni(null);
            // The live settings are copied into the INI data before the UI rows are built from it,
            // so the rows show current values.
            settings.CopyToIni();
            IniFile currentIni = settings;
            Utils.Controls.PropertyItemList currentItems = settings.CreateUIFrom(in currentIni);
            IniFile defaultsIni = defaults;
            EditIniSettingsDialog dialog = new EditIniSettingsDialog(currentItems, settings.CreateUIFrom(in defaultsIni))
            {
                Owner = this,
                SupportLink = app.GetContactSupportLink(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8288), qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8320))
            };
            app.SetWindowStyle(dialog, Utils.Styles.WindowChrome_Style.WindowKind.ResizeableDialog);
            dialog.BorderBrush = new SolidColorBrush(Func.ToColor(0xFFCF2828u));
            dialog.Background = new SolidColorBrush(Func.ToColor(0xFFFFFFFFu));
            dialog.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8356)] = new SolidColorBrush(Func.ToColor(0xFFCB7A01u));
            dialog.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8400)] = new SolidColorBrush(Func.ToColor(0xFF653D00u));
            dialog.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8448)] = new SolidColorBrush(Func.ToColor(0xFFCF2828u));
            if (dialog.ShowDialog() == true)
            {
                log.Details(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8482));
                // The dialog's result goes over the current settings, so what has no row is kept.
                IniFile result = settings.Clone();
                result.Add(dialog.GetResultIni());
                LoadSettings(result.ToString());
                settings.Save();
                FinalizeIni();
                return;
            }
            // When the dialog is not confirmed and reports Failed, the raw INI file editor opens
            // as a fallback. It uses the same save, reload, save and finalize order.
            if (dialog.Failed)
            {
                EditIniFileDialog fileDialog = new EditIniFileDialog(settings.FilePath) { Owner = this };
                app.SetWindowStyle(fileDialog, Utils.Styles.WindowChrome_Style.WindowKind.ResizeableDialog);
                fileDialog.frman.BeforeInitializeComponent = ApplyDialogStyle;
                settings.Save();
                if (fileDialog.ShowDialog() == true)
                {
                    LoadSettings();
                    settings.Save();
                    FinalizeIni();
                }
            }
        }

        private void SendCommand_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            // The command is a new IniFile holding one boolean set to true. After sending it,
            // takeLogFromPlugin is set on the processor.
            IniFile command = new IniFile();
            command.SetBool(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8554), qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8576), true, 0);
            printProcessor.SendCommand(command);
            printProcessor.takeLogFromPlugin = true;
        }

        private void InvokeCommand_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            PasteFiles();
        }

        /// <summary>
        /// Adds the files and folders on the clipboard (Ctrl+V, Shift+Ins).
        /// </summary>
        private void PasteFiles()
        {
            // Nothing happens unless the clipboard holds a file drop list.
            if (!Clipboard.ContainsFileDropList())
                return;
            List<string> paths = Clipboard.GetFileDropList().Cast<string>().Select(p => Win32.GetLongPathName(p)).ToList();
            // Unlike the two add buttons, pasted paths load in Auto mode with no masks.
            int added = LoadFilesOrFolders<string>(FilesOrFoldersToLoad.Auto, paths, null, 0);
            if (added > 0)
            {
                ShowFileList();
                log.Log(string.Format("Added {0} pasted files and folders", added));
            }
        }

        private void ClearList_Click(object sender, RoutedEventArgs e)
        {
            ClearAllEntries();
        }

        private void SaveList_btn_Click(object sender, RoutedEventArgs e)
        {
            Microsoft.Win32.SaveFileDialog dialog = new Microsoft.Win32.SaveFileDialog
            {
                Title = T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8612)),
                Filter = T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8648))
            };
            // The remembered folder for saving lists is reused as the start folder when it is set.
            if (!string.IsNullOrEmpty(SaveFileList_Folder))
                dialog.InitialDirectory = SaveFileList_Folder;
            if (dialog.ShowDialog() == false)
                return;

            log.Details(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8746));
            // InitialDirectory is stored back so the next save dialog starts from the same value.
            SaveFileList_Folder = dialog.InitialDirectory;
            SerializeFilelist(dialog.FileName);
        }

        private void LoadList_btn_Click(object sender, RoutedEventArgs e)
        {
            Microsoft.Win32.OpenFileDialog dialog = new Microsoft.Win32.OpenFileDialog
            {
                Title = T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8794)),
                Filter = T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(8830))
            };
            if (!LoadFileList_Folder.IsNullOrEmpty())
                dialog.InitialDirectory = LoadFileList_Folder;
            if (dialog.ShowDialog() == false)
                return;

            log.Details(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9004));
            LoadFileList_Folder = dialog.InitialDirectory;
            // AddListFiles returns a count, and ShowFileList runs only when it is above zero,
            // because it needs at least one item to scroll to.
            if (AddListFiles(dialog.FileName) > 0)
                ShowFileList();
        }

        public string SBInfo_Status
        {
            get
            {
                // An empty list takes priority over every status.
                if (!FileList.HasItems)
                    return T._("Status - Click 'Add Document/Zip' button to add files");
                switch (PcStatus)
                {
                    case GlobalStatus.Processing:
                        // While processing, a valid index is shown one-based. For example, index 0
                        // with 5 documents is formatted as 1 and 5, with a different text for
                        // single-job mode.
                        if (printingItemIndex >= 0 && printingItemIndex < FileList.Items.Count)
                        {
                            int count = CountDocuments();
                            if (printProcessor.settings.singleJob)
                                return string.Format(T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9174)), (printingItemIndex + 1), count);
                            else
                                return string.Format(T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9236)), (printingItemIndex + 1), count);
                        }
                        else if (printingItemIndex == -1)
                            return T._("Status - Done");
                        else if (printingItemIndex == -2)
                            return T._("Status - Done!!! (with errors)");
                        else if (printingItemIndex == -3)
                            return T._("Status - Done!!! (manually cancelled)    ");
                        else
                            return "";
                    case GlobalStatus.LoadingFiles:
                        return T._("Status - Sorting files...");
                    case GlobalStatus.Cancelling:
                        return T._("Status - Cancelling...");
                    case GlobalStatus.Paused:
                        return T._("Status - Done!!! (manually cancelled)    ");
                    default:
                        return T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9142));
                }
            }
        }
        public string SBInfo_List
        {
            get
            {
                if (!FileList.HasItems)
                    return T._("Add docs - Select a printer, then Add Document/Zip");
                // While files are loading the list text is empty. Otherwise it shows the count of
                // File entries.
                return PcStatus == GlobalStatus.LoadingFiles ? "" :
                    string.Format(T._("Add docs - {0} file(s)"), CountDocuments());
            }
        }
        /// <summary>
        /// Counts only entries whose ItemType is File. Entries of any other item type are skipped,
        /// so the result can be lower than FileList.Items.Count.
        /// </summary>
        private int CountDocuments()
        {
            int count = 0;
            foreach (FileEntry fe in files)
            {
                if (fe.ItemType == FileEntry.ListItemType.File)
                    count++;
            }
            return count;
        }

        /// <summary>
        /// Listview "Logswitch" button click
        /// </summary>
        private void LogSwitch_Click(object sender, RoutedEventArgs e)
        {
            string filepath = "";
            try
            {
                // The click comes from a control inside a row, so the tree is walked up from the
                // original source to find the ListViewItem that holds it.
                ListViewItem item = FindAncestor<ListViewItem>((DependencyObject)e.OriginalSource);

                int index = FileList.ItemContainerGenerator.IndexFromContainer(item);
                // IndexFromContainer gives -1 when the element is not a container of this list. In
                // that case no log is extracted.
                if (index != -1)
                {
                    FileEntry fe = FileList.Items[index] as FileEntry;
                    // A fresh path in the processor's temp folder receives this entry's part of
                    // the log, taken using its pos0, pos1 and logFileTime.
                    filepath = GetUniqueFilepath(printProcessor.TempFolderPath, "_Part", ".txt");
                    // The viewer opens only when GetPart returns 0.
                    if (log.GetPart(fe.pos0, fe.pos1, fe.logFileTime, filepath) == 0)
                    {
                        ViewLog viewLog = new ViewLog(T._("Log for this file"))
                        {
                            Owner = this
                        };
                        // The viewer is modal, so the temp file is still present while it is shown
                        // and is removed only after the viewer closes.
                        viewLog.ShowDialog(filepath);
                    }
                }
            }
            finally
            {
                // The finally block deletes the temp file even if extraction or the viewer throws.
                // The check skips deletion when no path was created.
                if (filepath != "")
                    DeleteFile(filepath);
            }
        }

        private void ViewLogFile_Executed(object sender, ExecutedRoutedEventArgs e)
        {
            // The full log opens non-modally straight from log.Path. No temp copy is made, so
            // there is nothing to delete.
            new ViewLog(T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9690))) { Owner = this }.Show(log.Path);
        }

        public string AddFilesBtnText
        {
            get
            {
                // In the short view the button shows no caption. The matching tooltip properties
                // below always return the text, so the label stays reachable.
                if (!IsShortView)
                    return T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7030), qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9710));
                return "";
            }
        }
        public string AddFolderBtnText
        {
            get
            {
                if (!IsShortView)
                    return T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7286), qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9710));
                return "";
            }
        }
        public string SettingsBtnText
        {
            get
            {
                if (!IsShortView)
                    return T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9792), qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9710));
                return "";
            }
        }
        /// <summary>
        /// Uses the same key pair as AddFilesBtnText but ignores IsShortView.
        /// </summary>
        public string AddFilesBtnText_ToolTip
        {
            get { return T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7030), qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9710)); }
        }
        public string AddFolderBtnText_ToolTip
        {
            get { return T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(7286), qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9710)); }
        }
        public string SettingsBtnText_ToolTip
        {
            get { return T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9792), qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9710)); }
        }
        public string StartBtnText_ToolTip
        {
            get
            {
                // The tooltip text depends on PcStatus. Processing and Paused each get their own
                // text, and every other status shares a third.
                if (PcStatus == GlobalStatus.Processing)
                    return T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(4760));
                if (PcStatus == GlobalStatus.Paused)
                    return T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9844));
                return T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(9812));
            }
        }
    }

}
