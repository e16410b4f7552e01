/*
 * Runs the settings window for printing: it works on a private copy of the main window's settings
 * and writes that copy back only when OK is pressed. A background worker prepares printer data and
 * clones the settings. The UI thread then loads the selected tab. After that, each tab switch
 * first saves the tab being left into the copy and then loads the new tab from it. Watermark and
 * pre-print operations share numbered EditOper_ sections in the copy, which are rewritten whenever
 * rows are added, moved or deleted. Import, export, reset to defaults and a recent-files list each
 * replace or snapshot the whole copy.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using Utils;
using Utils.Controls;
using Utils.Localization;
using Utils.Styles.WindowChrome_Style;
using TaskProcessor.Communicator;
using PrintConductor.Messages;
using System.Windows.Documents;
using System.Xml.Linq;

namespace PrintConductor.Visitors
{
    /// <summary>
    /// Interaction logic for FacadeModelVisitor.xaml
    /// </summary>
    public partial class FacadeModelVisitor : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Main window taken from Application.Current.MainWindow in the constructor; almost every
        /// method reaches printer data, the stored settings and follow-up calls through it, so the
        /// window must already exist when this dialog is built.
        /// </summary>
        private readonly TaskMessage _mainWindow;
        /// <summary>
        /// Field initializers run before the constructor body, so _app is already set when the
        /// constructor reads the saved size and tab from it.
        /// </summary>
        private readonly RequestModelVisitor _app = Application.Current as RequestModelVisitor;
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Raises PropertyChanged with the given property name; with no subscribers it does
        /// nothing.
        /// </summary>
        protected virtual void OnPropertyChanged(string i = null)
        {
            if (PropertyChanged != null) PropertyChanged(this, new PropertyChangedEventArgs(i));
        }
        /// <summary>
        /// Baseline from mapping.RevertAlgo(), filled by the loader. Reset clones it rather than
        /// using it directly, so it stays unchanged for later resets.
        /// </summary>
        private IniFile _defaultSettings;
        /// <summary>
        /// Working copy of the settings that every tab reads and writes. It stays null until
        /// Loader_DoWork runs, so code that touches it must wait for loading to finish.
        /// </summary>
        private IniFile _settings;
        /// <summary>
        /// Static reference to the most recently constructed dialog, assigned first thing in the
        /// constructor.
        /// </summary>
        internal static FacadeModelVisitor m_MappingContainer;
        public FacadeModelVisitor()
        {
            m_MappingContainer = this;
            (Application.Current as RequestModelVisitor).CancelUtils(this, WindowKind.Default);
            InitializeComponent();

            // The product name is passed as a format argument rather than being part of the "{0}
            // Settings" text.
            Title = string.Format(T._("{0} Settings"), "Print Conductor");

            // Window size and last tab come from values stored in _app.m_RoleComparator;
            // Window_Closing writes the same three fields back.
            Width = _app.m_RoleComparator._TestsComparator;
            Height = _app.m_RoleComparator.procComparator;
            // The stored tab index is clamped to the existing tabs, so a stale value can't select
            // a missing tab; with six tabs, 9 becomes 5.
            Tab_cnt.SelectedIndex = _app.m_RoleComparator.threadModel.Clamp(0, Tab_cnt.Items.Count - 1);

            _mainWindow = Application.Current.MainWindow as TaskMessage;

            // Each enum combo item shows the localized name (Item1) and keeps the value in Tag
            // (Item2); LoadGeneralPage and SaveGeneralPage set and read these combos through
            // SelectedValue.
            foreach (var pair in LocalizedEnums.NamesOf<DuplexMode>(LocalizedEnums.GetNameOf_DuplexMode))
            {
                DuplexMode_cbx.Items.Add(new ComboBoxItem() { Content = pair.Item1, Tag = pair.Item2 });
			}
            foreach (var pair in LocalizedEnums.NamesOf<PrinterColorMode>(LocalizedEnums.GetNameOf_PrinterColorMode))
            {
                ColorMode_cbx.Items.Add(new ComboBoxItem() { Content = pair.Item1, Tag = pair.Item2 });
            }
            foreach (var pair in LocalizedEnums.NamesOf<PageOrientation>(LocalizedEnums.GetNameOf_PageOrientation))
            {
                PageOrientation_cbx.Items.Add(new ComboBoxItem() { Content = pair.Item1, Tag = pair.Item2 });
            }
            PrintListTimes_spn.FormatString = T._("{0} time(s)");

            Advanced_pc.HelpText = T._("Use the navigation menu on the left to access the settings you want to change");
            Advanced_pc.DefaultSelectedNode = 21;
        }
        /// <summary>
        /// Runs Loader_DoWork once, started from Window_Loaded.
        /// </summary>
        private readonly AbortableBackgroundWorker _loader = new AbortableBackgroundWorker();
        /// <summary>
        /// Set by the first OK click so that later clicks return at once and the save sequence runs
        /// only one time.
        /// </summary>
        private bool _okClicked;
        /// <summary>
        /// Tab 4 is the watermark tab (see GetTabIndex); the add, move and delete handlers use this
        /// to choose which operations grid they act on.
        /// </summary>
        private bool IsWatermarksTab
        {
            get { return Tab_cnt.SelectedIndex == 4; }
        }
        private PropertyGrid CurrentOperationsGrid
        {
            get { return IsWatermarksTab ? EditOper_pg : PPO_EditOper_pg; }
        }
        /// <summary>
        /// Fills root with the Advanced tab's nodes from the given settings; LoadCurrentPage then
        /// hands that root to Advanced_pc.
        /// </summary>
        private PropertyItemList BuildAdvancedSettings(in IniFile from, PrEdNode root)
        {
            return TagContainer.PrintProperty(in from, this, root, false);
        }
        /// <summary>
        /// Builds the Print engine tab. For each printable file type it lists the available
        /// helpers, with any saved choice moved to the top, followed by disabled lines for
        /// applications that are missing or have an unsupported version.
        /// </summary>
        internal static PropertyItemList ExcludeIssuer(in IniFile from, TaskMessage mainWindow)
        {
            IniFile settings = from;
            PropertyItemList list = new PropertyItemList();
            var selectedHelpers = new Dictionary<FileType, Tuple<HelperId, bool>>();
            // Saved choices are keys named SetHelper_<extension> in the Print section. Since the
            // prefix is 10 characters, the length test keeps only names with at least two
            // characters after it, for example SetHelper_pdf gives "pdf".
            settings.EnumNames("Print", "SetHelper_")?.ForEach(name =>
            {
                if (name.Length >= 12)
                {
                    string extension = name.Substring(10);
                    FileType fileType;
                    // The extension is mapped to a file type by checking a dummy file name
                    // "A.<extension>". Entries whose extension isn't recognised, or whose helper
                    // is None, are skipped.
                    if (((TaskInvoker)mainWindow.m_Object).fileInfo.GetFileType("A." + extension, out fileType, false) == RC.OK)
                    {
                        HelperId helper = settings.GetEnum<HelperId>("Print", name, HelperId.None);
                        bool autoSelect = settings.GetBool("Print", name, true, 1);
                        if (helper != HelperId.None)
                        {
                            selectedHelpers.Add(fileType, new Tuple<HelperId, bool>(helper, autoSelect));
                        }
                    }
                }
            });

            // AvailablePrintFormats maps each file type to its helper list, with the default
            // helper first; format.Value[0] below relies on that first entry.
            foreach (var format in mainWindow.m_Object.AvailablePrintFormats)
            {
                List<HelperId> helpers = format.Value;
                if (selectedHelpers.ContainsKey(format.Key))
                {
                    // The saved helper is swapped to position 0 only when it is in the list and
                    // not already first. ToList makes a copy, so the shared list in
                    // AvailablePrintFormats keeps its order. Example: list [X, Y, Z] with saved Y
                    // becomes [Y, X, Z] here only.
                    int index = helpers.IndexOf(selectedHelpers[format.Key].Item1);
                    if (index != -1 && index != 0)
                    {
                        helpers = helpers.ToList();
                        helpers.Swap(0, index);
                    }
                }

                var items = new List<Tuple<string, int, bool>>();
                // Each helper becomes an enabled entry whose text is its enum name and whose value
                // is its integer id.
                helpers.ForEach(helper => items.Add(new Tuple<string, int, bool>(helper.ToString(), (int)helper, true)));

                // Applications that block a format are added after the helpers as disabled entries
                // with value 0. All not-installed ones come first, then the unsupported-version
                // ones, each group in the order Distinct gives.
                if (mainWindow.m_Object.NeedInstallApps.ContainsKey(format.Key))
                {
                    var apps = mainWindow.m_Object.NeedInstallApps[format.Key].Distinct();
                    int notInstalled = 0;
                    int unsupported = 0;
                    foreach (var app in apps)
                    {
                        if (app.Item2 == AppStatus.NotInstalled) notInstalled++;
                        else unsupported++;
                    }
                    if (notInstalled > 0)
                    {
                        foreach (var app in apps)
                        {
                            if (app.Item2 == AppStatus.NotInstalled)
                                items.Add(new Tuple<string, int, bool>(string.Format("{0} not installed", app.Item1), 0, false));
                        }
                    }
                    if (unsupported > 0)
                    {
                        foreach (var app in apps)
                        {
                            if (app.Item2 == AppStatus.UnsupportedVersion)
                                items.Add(new Tuple<string, int, bool>(string.Format("{0} unsupported version", app.Item1), 0, false));
                        }
                    }
                }

                string key = "SetHelper_" + format.Key.ToString();
                // The selected value is the possibly reordered first helper and the default is the
                // original first one, so every format must list at least one helper. The check box
                // stores the auto-select flag under the same key.
                list.AddListBoxWithCheckBox("Print engine", "Print", key, format.Key.ToString().ToUpperInvariant(), (int)helpers[0], (int)format.Value[0], items, T._("Auto-select most suitable engine"), settings.GetBool("Print", key, true, 1), true);
            }
            return list;
        }
        /// <summary>
        /// Builds the File extension aliases tab with one alias editor per known extension, in
        /// sorted order.
        /// </summary>
        internal static PropertyItemList MoveIssuer(in IniFile from)
        {
            PropertyItemList list = new PropertyItemList();
            var customAliases = new Dictionary<string, List<string>>();
            // Custom aliases are keys named AddExt_<extension> in the General section. The
            // 7-character prefix is removed and the rest lowercased, so AddExt_TIF with ["tiff",
            // "tf"] becomes customAliases["tif"].
            List<string> names = from.EnumNames("General", "AddExt_");
            if (!names.IsNullOrEmpty())
            {
                foreach (string name in names)
                {
                    List<string> aliases = from.GetStringList("General", name, null);
                    // Empty alias lists and names with nothing after the prefix are ignored; if
                    // the same extension appears again in different case, the later entry wins.
                    if (!aliases.IsNullOrEmpty() && name.Length > 7)
                    {
                        customAliases[name.Substring(7).ToLowerInvariant()] = aliases;
                    }
                }
            }

            Dictionary<string, List<string>> defaultAliases = Communicator.GetDefault_FileExtensionAliases();
            foreach (string extension in FilesInfo.EnumAllExtensions().OrderBy(x => x))
            {
                string title = extension.ToUpperInvariant();
                // The built-in default text is looked up only for extensions that have custom
                // aliases; other extensions get an editor with no value and an empty default.
                if (customAliases.ContainsKey(extension))
                {
                    string defaultText = "";
                    foreach (var pair in defaultAliases)
                    {
                        if (extension == pair.Key)
                        {
                            List<string> defaults = pair.Value;
                            defaultText = PropertyItemList.List2QuotedText(ref defaults);
                            break;
                        }
                    }
                    list.AddQuotedTextEditorPicker("File extension aliases", "General", "AddExt_" + extension, title, customAliases[extension], defaultText);
                }
                else
                {
                    list.AddQuotedTextEditorPicker("File extension aliases", "General", "AddExt_" + extension, title, null, "");
                }
            }
            return list;
        }
        /// <summary>
        /// Checks a page range string. It accepts the basic syntax first and, only when
        /// Interface.AllowAdvancedPageRangeSyntax is on, the advanced syntax as a fallback. Null or
        /// empty input returns false. The method reads _settings, so it must not run before loading
        /// finishes.
        /// </summary>
        internal bool RunIssuer(string pageRange)
        {
            if (!pageRange.IsNullOrEmpty())
            {
                List<Tuple<int, int>> ranges;
                if (PageRangeWrapper.FromString(pageRange, int.MaxValue, out ranges)) return true;

                string error;
                if (_settings.GetBool("Interface", "AllowAdvancedPageRangeSyntax", false) && PageRangeWrapper.TryParseWordPageRange(pageRange, null, out ranges, out error)) return true;
            }
            return false;
        }
        /// <summary>
        /// The worker starts only after the window has loaded, so slow printer queries don't delay
        /// the window from appearing.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            ((BackgroundWorker)_loader).DoWork += new DoWorkEventHandler(Loader_DoWork);
            ((BackgroundWorker)_loader).RunWorkerAsync();
		}
        /// <summary>
        /// Runs on the worker thread. Printer collections are filled first. The main window update
        /// must run on the UI thread, so it is passed through Invoke and waits. The settings are
        /// cloned after that, and the tab is loaded later through BeginInvoke because controls may
        /// only be touched on the UI thread.
        /// </summary>
        private void Loader_DoWork(object sender, DoWorkEventArgs e)
        {
            _mainWindow.m_Object.ps.FillOutAllSettingsCollections();
            _app.Dispatcher.Invoke(new Action(delegate ()
            {
                _mainWindow.m_Facade.filterComparator = _mainWindow.UpdateThread();
            }));

            _mainWindow.mapping.TestProperty();
            // _settings becomes an independent working copy, so edits in this dialog don't affect
            // the main window's settings until OK pushes them back.
            _settings = _mainWindow.mapping.Clone();
            _defaultSettings = _mainWindow.mapping.RevertAlgo();

            Dispatcher.BeginInvoke(new Action(delegate ()
            {
                LoadSettings();
            }), DispatcherPriority.ContextIdle);
        }
        /// <summary>
        /// Loads the visible tab from _settings and then subscribes to tab changes. Subscribing
        /// only here means a tab switch made during loading can't call SavePage while _settings is
        /// still null. If anything throws, the error is shown and the dialog closes with a false
        /// result.
        /// </summary>
        private void LoadSettings()
        {
            try
            {
                BusyIndicator_prg.Show(T._("Settings are loading, please wait…"));
                LoadCurrentPage();
                Tab_cnt.SelectionChanged += new SelectionChangedEventHandler(Tab_cnt_SelectionChanged);
            }
            catch (Exception ex)
            {
                RichMsgBox.Show(string.Format("Settings dialog failed\n{0}", ex), "Alert", RichMsgBox.ButtonKind.Ok, MessageBoxImage.Error);
                DialogResult = false;
            }
            finally
            {
                BusyIndicator_prg.Hide();
            }
        }
        /// <summary>
        /// Writes the window size and tab back to the fields the constructor reads. Index -1 (no
        /// tab selected) is not stored.
        /// </summary>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            T.Enabled = true;

            _app.m_RoleComparator._TestsComparator = Width;
            _app.m_RoleComparator.procComparator = Height;
            if (Tab_cnt.SelectedIndex != -1) { _app.m_RoleComparator.threadModel = Tab_cnt.SelectedIndex; }
        }
        /// <summary>
        /// While false, RefreshPreview and RefreshSummaryText return at once. LoadGeneralPage
        /// clears it so that control change events raised while fields are filled don't redraw the
        /// preview for each one.
        /// </summary>
        bool _previewEnabled = true;
        private void LoadGeneralPage()
        {
            _previewEnabled = false;

            // "all" is the stored marker for the whole document; it selects the All pages button
            // and leaves the range box empty. Any other text selects the range button and goes
            // into the box.
            string pageRange = _settings.GetString("General", "PageRange", "all");
            AllPages_rbt.IsChecked = (pageRange == "all");
            // The range button gets the inverse of the All pages button. A null (indeterminate)
            // state is passed through unchanged.
            PageRange_rbt.IsChecked = AllPages_rbt.IsChecked == null ? (bool?)null : !AllPages_rbt.IsChecked.Value;
            PageRange_edt.Text = pageRange == "all" ? "" : pageRange;

            ((MultiplePagesPerSheet_PickerControl)Collage_ctrl.Dialog).Get(_settings, "PagesCollage", "");

            // The stored tray id is preselected if present. True hides the MemoryUsb source on
            // this page.
            FillPaperSources(PaperSource_cbx, PaperSource_txt, _settings.GetInt("Print", "SourceTrayID", (int)SourceTrayId.AutoSelect), true);
            DuplexMode_cbx.SelectedValue = _settings.GetInt("Print", "DuplexMode", (int)DuplexMode.AsInPrinterDriverSettings);
            ColorMode_cbx.SelectedValue = _settings.GetInt("Print", "ColorMode", (int)PrinterColorMode.AsInPrinterDriverSettings);
            PageOrientation_cbx.SelectedValue = _settings.GetInt("Print", "PageOrientation", (int)PageOrientation.Auto);
            Copies_spn.Value = _settings.GetInt("Print", "Copies", 1);
            FillCollationModes(Collation_cbx, (CollationMode)_settings.GetInt("Print", "Collate", (int)CollationMode.ByDocuments));
            PrintListTimes_spn.Value = _settings.GetInt("Print", "PrintListTimes", 1);
            PrintCoverPage_cbx.IsChecked = _settings.GetBool("Interface", "PrintCoverPage", false);
            FillCoverPages(CoverPageName_cbx, _settings.GetString("Interface", "CoverPageTemplate", "Filename with Print Conductor logo"));
            PrintReportPage_cbx.Content = T._("Print report page");
            PrintReportPage_cbx.IsChecked = _settings.GetBool("Interface", "PrintReportPage", false);

            // Preview and summary are turned back on and redrawn once, now that every control
            // holds its loaded value.
            _previewEnabled = true;
            RefreshPreview();
        }

        /// <summary>
        /// Writes the General tab's controls into the given settings, matching the keys
        /// LoadGeneralPage reads. The enum combos are cast straight from SelectedValue, so each
        /// must have a selection.
        /// </summary>
        private void SaveGeneralPage(IniFile item)
        {
            item.SetString("General", "PageRange", GetPageRange());
            ((MultiplePagesPerSheet_PickerControl)Collage_ctrl.Dialog).Set(_settings, "PagesCollage", "");
            // The tray and collation ids come from the selected item's Tag. With no selection they
            // fall back to AutoSelect and ByDocuments.
            item.SetInt("Print", "SourceTrayID", (int)((PaperSource_cbx.SelectedItem as ComboBoxItem)?.Tag ?? SourceTrayId.AutoSelect));
			item.SetInt("Print", "DuplexMode", (int)DuplexMode_cbx.SelectedValue);
            item.SetInt("Print", "ColorMode", (int)ColorMode_cbx.SelectedValue);
            item.SetInt("Print", "PageOrientation", (int)PageOrientation_cbx.SelectedValue);
            // The copies spinner is refreshed from its text box first, so a number typed but not
            // yet committed is still saved.
            Copies_spn.RefreshValueFromTextBox();
            item.SetInt("Print", "Copies", (int)Copies_spn.Value);
            item.SetInt("Print", "Collate", (int)((Collation_cbx.SelectedItem as ComboBoxItem)?.Tag ?? CollationMode.ByDocuments));
            item.SetInt("Print", "PrintListTimes", (int)PrintListTimes_spn.Value);
            item.SetBool("Interface", "PrintCoverPage", PrintCoverPage_cbx.IsChecked.GetValueOrDefault());
            item.SetBool("Interface", "PrintReportPage", PrintReportPage_cbx.IsChecked.GetValueOrDefault());

            // A Tag of "*" marks the custom template entry that FillCoverPages adds for a path.
            // Its text is stored with a leading "*" so that FillCoverPages can recognise it on the
            // next load. Library templates are stored by name only.
            string coverPageToEmbed = (CoverPageName_cbx.SelectedItem as ComboBoxItem)?.Tag as string;
            if (coverPageToEmbed == "*") item.SetString("Interface", "CoverPageTemplate", "*" + CoverPageName_cbx.Text);
            else item.SetString("Interface", "CoverPageTemplate", CoverPageName_cbx.Text);
        }

        /// <summary>
        /// Commits the dialog. It saves the visible tab, checks the printer name and temp folder,
        /// pushes _settings back into the main window, saves it there, runs the main window's
        /// follow-up calls and closes with a true result.
        /// </summary>
        private void Ok_btn_Click(object sender, RoutedEventArgs e)
        {
            if (_okClicked) return;
            _okClicked = true;
            if (!_mainWindow.activation.DefineAuthentication())
                _mainWindow.m_Object.m_ItemComparator = true;
            T.Enabled = true;

            // Only the visible tab still holds unsaved edits; every other tab was written to
            // _settings when it was left. It is saved first, so the checks below read its edits.
            SavePage(Tab_cnt.SelectedIndex);

            // The stored printer is matched by exact text against the main window's printer list.
            // If it isn't there, the main window's current printer name and DEVMODE bytes replace
            // it and a warning names both printers.
            var absPath1 = _settings.GetString("Print", "PrinterName");
            if (absPath1 != null)
            {
                bool useDefaultPrinter = true;
                foreach (object entry in _mainWindow.SelectPrinter_cbx.Items)
                {
                    ComboBoxItem item = entry as ComboBoxItem;
                    if (item != null)
                    {
                        string s1 = item.Content as string;
                        if (s1 != null && s1 == absPath1)
                        {
                            _mainWindow.SelectPrinter_cbx.SelectedItem = item;
                            useDefaultPrinter = false;
                            break;
                        }
                    }
                }

                if (useDefaultPrinter == true)
                {
                    _settings.SetString("Print", "PrinterName", _mainWindow.m_Object.ps.PrinterName);
                    _settings.SetBlob("Print", "PrinterRawDevmode", _mainWindow.m_Object.ps.Devmode);
                    RichMsgBox.Show(string.Format(T._("The specified printer \"{0}\" is not found in the current configuration.\nThe previous printer \"{1}\" will be selected."), absPath1, _mainWindow.m_Object.ps.PrinterName), T._("Warning"), RichMsgBox.ButtonKind.Ok, MessageBoxImage.Warning);
                }
            }

            // The temp path is expanded and combined into a unique Print Conductor folder. If that
            // folder neither exists nor can be created, the setting is reset to %TEMP% and the
            // user is warned.
            var absPath2 = _settings.GetString("General", "TempFolderPath", "");
            if (absPath2 != null)
            {
                var expandedPath2 = absPath2.ExpandPathMacros().GetUniqueFolder("Print Conductor", true);
                if (!expandedPath2.FolderExists() && !expandedPath2.CreateFolder())
                {
                    _settings.SetString("General", "TempFolderPath", "%TEMP%");
					RichMsgBox.Show(string.Format(T._("The specified Temp folder path \"{0}\" is not found and can't be created.\nThe \"{1}\" path will be selected."), absPath2, "%TEMP%"), T._("Warning"), RichMsgBox.ButtonKind.Ok, MessageBoxImage.Warning);
                }
            }

            // The main window's settings are replaced with the text form of _settings and then
            // saved. The calls after that run in this fixed order on the main window.
            _mainWindow.UpdateContainer(_settings.ToString());
            _mainWindow.mapping.Save();

            _mainWindow.VisitContainer();

            _mainWindow.ConcatContainer();
            _mainWindow.CallContainer();
            _mainWindow.SortComparator();
            _mainWindow.RegisterContainer(true);
            DialogResult = true;
            Close();
        }
        /// <summary>
        /// Fills a tray combo from the printer's paper sources. Ids below zero are listed first
        /// with their names passed through T._, and a separator comes before the first non-negative
        /// id. If no source is left, the combo and its label are disabled.
        /// </summary>
        private void FillPaperSources(ComboBox comboBox, TextBlock label, int selectedId, bool hideMemoryUsb)
        {
			try
			{
                comboBox.Items.Clear();

                // The dictionary is copied, so removing MemoryUsb here leaves the printer's own
                // list unchanged.
                Dictionary<int, string> srcTrays = new Dictionary<int, string>(_mainWindow.m_Object.ps.PaperSources);
                if (hideMemoryUsb && srcTrays.ContainsKey((int)SourceTrayId.MemoryUsb))
                {
                    srcTrays.Remove((int)SourceTrayId.MemoryUsb);
                }

                if (srcTrays.Count == 0)
                {
                    comboBox.IsEnabled = false;
                    label.IsEnabled = false;
                    return;
                }

                int idx = 0;
                bool prevIndexIsNegative = false;
                foreach (var item in srcTrays)
                {
                    // idx counts separators too, so it always matches the item's position in the
                    // combo. Example: keys -1, -2, 3 give [-1, -2, separator, 3], and selectedId 3
                    // selects index 3.
                    if (item.Key >= 0 && prevIndexIsNegative)
                    {
                        comboBox.Items.Add(new System.Windows.Controls.Separator());
                        idx++;
                    }
                    prevIndexIsNegative = (item.Key < 0);

                    comboBox.Items.Add(new ComboBoxItem() { Content = item.Key < 0 ? T._(item.Value) : item.Value, Tag = item.Key });
                    if (selectedId == item.Key) comboBox.SelectedIndex = idx;
                    idx++;
                }

                // An id that isn't listed falls back to the first entry. Any exception is
                // swallowed and leaves the combo as far as it was filled.
                if (comboBox.SelectedIndex < 0) comboBox.SelectedIndex = 0;
            }
			catch
			{
			}
		}
        /// <summary>
        /// Lists every CollationMode value with its label and the value in Tag, and selects the
        /// given mode or, if it isn't found, the first item. A value without a case in the switch
        /// is added with no text.
        /// </summary>
        private void FillCollationModes(ComboBox comboBox, CollationMode selected)
        {
            comboBox.Items.Clear();

            int itemIdx = 0;
            foreach (CollationMode value in Enum.GetValues(typeof(CollationMode)))
            {
                string item_name = null;
                switch (value)
                {
                    case CollationMode.AsInPrinterDriverSettings:
                        item_name = T._("As in printer");
                        break;
                    case CollationMode.ByPages:
                        item_name = T._("By pages");
                        break;
                    case CollationMode.ByDocuments:
                        item_name = T._("By documents");
                        break;
                }
                comboBox.Items.Add(new System.Windows.Controls.ComboBoxItem
                {
                    Content = item_name,
                    Tag = value
                });
                if (selected == value) comboBox.SelectedIndex = itemIdx;
                ++itemIdx;
            }

            if (comboBox.SelectedIndex < 0) comboBox.SelectedIndex = 0;
        }
        /// <summary>
        /// Fills the cover page combo in this order: library templates, a separator, the custom
        /// path entry (Tag "*") and a separator only when selected starts with "*", then Browse
        /// (Tag "brw"), a separator, Designer (Tag "cpd") and a small disabled spacer.
        /// </summary>
        private void FillCoverPages(ComboBox comboBox, string selected)
        {
            try
            {
                comboBox.Items.Clear();

                string[] coverPageNames = _mainWindow.m_Object.EnumCoverPages();
                // With no library templates the method returns right after clearing, leaving the
                // combo empty with no selection.
                if (coverPageNames.IsNullOrEmpty()) return;

                int idx = 0;

                foreach (string item in coverPageNames)
                {
                    comboBox.Items.Add(new System.Windows.Controls.ComboBoxItem { Content = item });
                    if (selected == item) comboBox.SelectedIndex = idx;
                    ++idx;
                }

                comboBox.Items.Add(new System.Windows.Controls.Separator());
                ++idx;

                // Example: "*C:\\page.pdf" adds an entry showing C:\\page.pdf, tagged "*", and
                // selects it, since idx points just past the first separator.
                if (selected.StartsWith("*")) // Custom template specified by path
                {
                    comboBox.Items.Add(new ComboBoxItem { Content = selected.TrimStart('*'), Tag = "*" });
                    comboBox.SelectedIndex = idx;
                    ++idx;

                    comboBox.Items.Add(new System.Windows.Controls.Separator());
                    ++idx;
                }

                comboBox.Items.Add(new ComboBoxItem { Content = T._("-Browse for file-"), Tag = "brw" });
                comboBox.Items.Add(new System.Windows.Controls.Separator());
                comboBox.Items.Add(new ComboBoxItem { Content = T._("-Open Cover page Designer-"), Tag = "cpd" });
                comboBox.Items.Add(new System.Windows.Controls.ComboBoxItem { Height = 3, IsEnabled = false });

                // A name that matches no entry falls back to the first template. Exceptions are
                // swallowed and leave the combo as far as it was filled.
                if (comboBox.SelectedIndex < 0) comboBox.SelectedIndex = 0;
            }
            catch
            {
            }
        }
        /// <summary>
        /// Turns picking the Browse or Designer entry into an action. A chosen file becomes a
        /// custom "*path" entry by refilling the list; cancelling restores the previous selection.
        /// Items whose tag isn't brw or cpd fall through the switch.
        /// </summary>
        private void CoverPageName_cbx_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ComboBox comboBox = sender as ComboBox;

            // Puts back the item that was selected before. This raises SelectionChanged again, and
            // that second pass is handled by the switch like any other item.
            void RestorePreviousSelection()
            {
                if (e.RemovedItems != null && e.RemovedItems.Count > 0)
                {
                    comboBox.SelectedItem = e.RemovedItems[0];
                }
            }

            if (comboBox != null && comboBox.SelectedItem is ComboBoxItem one)
            {
                switch (one.Tag as string)
                {
                    case "brw":
                        var dlg = new Microsoft.Win32.OpenFileDialog()
                        {
                            Title = T._("Select a file to be used as a service page"),
                            CheckFileExists = false,
                        };
                        if (dlg.ShowDialog().GetValueOrDefault())
                        {
                            FillCoverPages(comboBox, "*" + dlg.FileName);
                        }
                        else
                        {
                            RestorePreviousSelection();
                        }
                        break;
                    case "cpd":
                        // The designer is modal. Its Filepath is offered as the template only if
                        // that file exists and the user confirms; otherwise the old selection
                        // comes back.
                        var cpd = new CoverPageDesigner(null) { Owner = this };
                        (Application.Current as RequestModelVisitor).CancelUtils(cpd, WindowKind.Default);
                        cpd.ShowDialog();
                        if (cpd.Filepath.FileExists())
                        {
                            if (RichMsgBox.Result.Yes == RichMsgBox.Show(string.Format(T._("Do you want to set \"{0}\" as cover page template?"), cpd.Filepath), T._("Confirm"), RichMsgBox.ButtonKind.YesNo, MessageBoxImage.Question))
                            {
                                FillCoverPages(comboBox, "*" + cpd.Filepath);
                            }
                            else
                            {
                                RestorePreviousSelection();
                            }
                        }
                        else
                        {
                            RestorePreviousSelection();
                        }
                        break;
                }
            }
        }
        /// <summary>
        /// SelectionChanged bubbles up from combo boxes inside the tabs, so only events raised by
        /// the TabControl itself are handled. The tab being left is saved by its name before the
        /// new tab is loaded, so edits survive switching tabs.
        /// </summary>
        private void Tab_cnt_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (e.Source is TabControl && e.RemovedItems.Count > 0)
                if (e.RemovedItems[0] is TabItem removed)
                {
                    SavePage(GetTabIndex(removed));
                    LoadCurrentPage();
                }
        }
        /// <summary>
        /// After confirmation, _settings is replaced by a fresh clone of the defaults and only the
        /// visible tab is reloaded. Other tabs pick up the defaults when they are next entered,
        /// since each load reads _settings.
        /// </summary>
        private void ResetToDefault_btn_Click(object sender, RoutedEventArgs e)
        {
            if (RichMsgBox.Result.Yes == RichMsgBox.Show(T._("All settings will be set to default.\nClick \"Yes\" to proceed."), T._("Warning"), RichMsgBox.ButtonKind.YesNo, MessageBoxImage.Warning))
            {
                _settings = _defaultSettings.Clone();
                LoadCurrentPage();
            }
        }
        /// <summary>
        /// Fills the visible tab from _settings. It is the only loader, used at startup, on tab
        /// switch, reset and import, and pairs with SavePage index for index.
        /// </summary>
        private void LoadCurrentPage()
        {
            switch (Tab_cnt.SelectedIndex)
            {
                case 0:
                    LoadGeneralPage();
                    break;
                case 1:
                    T.Enabled = false;
                    PrEdNode root = new PrEdNode();
                    BuildAdvancedSettings(in _settings, root);
                    Advanced_pc.SetRoot(root, _app.m_RoleComparator.containerModel);
                    T.Enabled = true;
                    break;
                // Tabs 2 and 3 are rebuilt from the lists made by ExcludeIssuer and MoveIssuer
                // each time they are entered.
                case 2: PrintEngine_pg.FromList(ExcludeIssuer(in _settings, _mainWindow)); break;
                case 3: FileExtensionAliases_pg.FromList(MoveIssuer(in _settings)); break;
                case 4:
                    {
                        EditOper_pg.FromListWithClearIfNullOrEmpty(GetWatermarkOperations(in _settings));
                        break;
                    }
                case 5:
                    {
                        PPO_EditOper_pg.FromListWithClearIfNullOrEmpty(GetPrePrintOperations(in _settings));
                        break;
                    }
            }
        }

        /// <summary>
        /// Writes the tab with the given index back into _settings, using the same index order as
        /// LoadCurrentPage. The Advanced tab is stored under the Interface.SettingsDialog key only
        /// when its control returns a result.
        /// </summary>
        private void SavePage(int previous_value)
        {
            switch (previous_value)
            {
                case 0: // General page
                    SaveGeneralPage(_settings);
                    break;
                case 1: // Advanced
                    if (Advanced_pc.TryGetResult(out PrEdSettings prEdSettings, _settings))
                    {
                        const string key = "Interface.SettingsDialog";
                        prEdSettings.Set(_settings, key);
                    }
					break;
                case 2: PrintEngine_pg.ToIni(_settings); break;
                case 3: FileExtensionAliases_pg.ToIni(_settings); break;
                case 4:
                    {
                        EditOper_pg.ToIni(_settings);
                        break;
                    }
                case 5:
                    {
                        PPO_EditOper_pg.ToIni(_settings);
                        break;
                    }
            }
        }
        /// <summary>
        /// Maps a tab to the index used by LoadCurrentPage and SavePage. An unknown name gives 0,
        /// the General tab.
        /// </summary>
        private int GetTabIndex(TabItem tab)
        {
            switch (tab.Name)
            {
                case "Common_tab": return 0;
                case "Advanced_tab": return 1;
                case "PrintEngine_tab": return 2;
                case "FileExtensionAliases_tab": return 3;
                case "Watermarks_tab": return 4;
                case "PrePrintOperations_tab": return 5;
            }
            return 0;
        }

        /// <summary>
        /// Exports the current edits without committing them. The main window's settings text is
        /// kept, replaced with _settings for the file write, and then put back whether or not the
        /// write succeeded.
        /// </summary>
        private void Export_btn_Click(object sender, RoutedEventArgs e)
        {
            var dlg = new Microsoft.Win32.SaveFileDialog()
            {
                Title = T._("Export settings"),
                Filter = T._("File list (*.ini)|*.ini|All Files (*.*)|*.*"),
                FileName = "PC-settings " + DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
            };

            if (dlg.ShowDialog().GetValueOrDefault())
            {
                string oldContents = _mainWindow.mapping.ToString();

                // The visible tab is saved first so that its unsaved edits are included in the
                // exported file.
                SavePage(Tab_cnt.SelectedIndex);
                _mainWindow.UpdateContainer(_settings.ToString());
                _mainWindow.mapping.TestProperty();

                if (_mainWindow.mapping.SaveToFile(dlg.FileName))
                {
                    _mainWindow.config.ExcludeProperty("\"Save settings\" dialog OK", false);
                    AddToRecentFiles(dlg.FileName);
                }
                _mainWindow.UpdateContainer(oldContents);
            }
        }
        /// <summary>
        /// Puts the path at the top of the recent-files list. Distinct keeps the first copy, so a
        /// repeated path moves up; the list is limited to 64 entries. Example: [a, b] plus b
        /// becomes [b, a, b] and then [b, a]. The list is also stored in _settings under MRSF_
        /// keys.
        /// </summary>
        private void AddToRecentFiles(string path)
        {
            var files = _mainWindow._Dispatcher.m_RoleComparator.m_BaseModel;
            files.Insert(0, path);
            files = files.Distinct().ToList();
            if (files.Count > 64) files.Remove(files.Last());
            _mainWindow._Dispatcher.m_RoleComparator.m_BaseModel = files;
            _settings.SetStringEntriesList(files, "Interface", "MRSF_");
        }
        /// <summary>
        /// Callback from the recent-files popup. It sets up the open dialog text, fills the list
        /// or, when the list is empty, opens the import dialog directly and returns false. It also
        /// stores list edits and imports the chosen file.
        /// </summary>
        private bool MRUDControlStatusChanged(RecentFilesPopupControl popup, RecentFilesPopupControl.Status status)
        {
            switch (status)
            {
                case RecentFilesPopupControl.Status.Initializing:
                    popup.OFD_Title = T._("Import settings");
                    popup.OFD_Filter = T._("File list (*.ini)|*.ini|All Files (*.*)|*.*");
                    break;
                case RecentFilesPopupControl.Status.NoMRUD:
                    if (_mainWindow._Dispatcher.m_RoleComparator.m_BaseModel.IsNullOrEmpty())
                    {
                        Import_btn_Click(Import_btn, null);
                        return false;
                    }
                    else
                    {
                        popup.Init(_mainWindow._Dispatcher.m_RoleComparator.m_BaseModel);
                    }
                    break;
                case RecentFilesPopupControl.Status.MRUDChanged:
                    _mainWindow._Dispatcher.m_RoleComparator.m_BaseModel = popup.MRUDList.ToList();
                    break;
                case RecentFilesPopupControl.Status.SelectionChanged:
                    if (popup.Filepath != null)
                    {
                        ImportSettings(popup.Filepath);
                    }
                    break;
            }
            return true;
        }
        private void Import_btn_Click(object sender, RoutedEventArgs e)
        {
            var dlg = new Microsoft.Win32.OpenFileDialog()
            {
                Title = T._("Import settings"),
                Filter = T._("File list (*.ini)|*.ini|All Files (*.*)|*.*"),
            };

            if (dlg.ShowDialog().GetValueOrDefault())
            {
                ImportSettings(dlg.FileName);
            }
        }

        /// <summary>
        /// Replaces _settings with a settings file, but only if it has a PC ProductVersion entry
        /// with at least two numbers. A major version below 11 gives a compatibility warning but is
        /// still loaded. The imported file is not merged: the whole working copy is replaced, and
        /// nothing is committed until OK.
        /// </summary>
        private void ImportSettings(string path)
        {
            void ShowInvalidFileWarning()
            {
                RichMsgBox.Show(string.Format(T._("File \"{0}\"\nis not the valid {1} settings file")
                    , path, "Print Conductor"), T._("Warning"), RichMsgBox.ButtonKind.Ok
                    , MessageBoxImage.Warning);
            }

            var src = IniFile.FromFile(path);
            if (src != null && src.EntryExists("PC", "ProductVersion", -1))
            {
                var version = src.GetIntList("PC", "ProductVersion");
                if (version != null && version.Count >= 2)
                {
                    if (version[0] < 11 || version[1] < 0)
                    {
                        RichMsgBox.Show(string.Format(T._("File \"{0}\"\nwas created by an old version of {1} {2}.{3} and may not be fully compatible"),
                                path, "Print Conductor", version[0], version[1]),
                                T._("Warning"), RichMsgBox.ButtonKind.Ok, MessageBoxImage.Warning);
                    }

                    // Only the visible tab is reloaded here. Other tabs read the new copy when
                    // entered, and AddToRecentFiles writes its list into the imported copy.
                    _settings = src;
                    LoadCurrentPage();
					AddToRecentFiles(path);
					RichMsgBox.Show(string.Format(T._("File \"{0}\"\nwas loaded successfully.\nPress OK button in parent dialog to accept the settings"), path), T._("Information"), RichMsgBox.ButtonKind.Ok, MessageBoxImage.Information);
                    _mainWindow.config.ExcludeProperty("\"Load settings\" dialog OK\n", false);
                }
                else
                {
                    ShowInvalidFileWarning();
                }
            }
            else
            {
                ShowInvalidFileWarning();
            }
        }
        /// <summary>
        /// Opens a help link for the visible tab. Tab 1 and any index not listed use the general
        /// "help" link.
        /// </summary>
        private void Help_btn_Click(object sender, RoutedEventArgs e)
        {
            string url = null;

            var app = Application.Current as RequestModelVisitor;
            switch (Tab_cnt.SelectedIndex)
            {
                case 0: url = app.ValidateUtils(); break;
                default: url = app.RevertProperty("help"); break;
                case 2: url = app.TestUtils(); break;
                case 3: url = app.ConcatUtils(); break;
                case 4: url = app.ForgotUtils(); break;
                case 5: url = app.PrintUtils(); break;
            }

            Win32.ShellExecute(url);
        }
        /// <summary>
        /// A left click opens the button's context menu below it; that menu holds the Add… items
        /// handled further down.
        /// </summary>
        private void AddNew_btn_Click(object sender, RoutedEventArgs e)
        {
            if (sender is Button btn)
            {
                btn.ContextMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
                btn.ContextMenu.PlacementTarget = btn;
                btn.ContextMenu.IsOpen = true;
            }
        }
        /// <summary>
        /// Removes every EditOper_ section from _settings. Callers then rewrite the sections from
        /// the grids, so the settings match the rows exactly.
        /// </summary>
        private void RemoveOperationSections()
        {
            List<string> list = _settings.EnumSections("EditOper_");
            if (list != null) list.ForEach(new Action<string>(RemoveSettingsSection));
        }
        /// <summary>
        /// Adds a new operation of the given kind after all existing ones. First both grids are
        /// written back, so deletions and edits are kept. Then all EditOper_ sections are
        /// renumbered 1..n in sorted order, keeping their suffix, and the new section gets n+1.
        /// </summary>
        void AddOperation(ProcId i)
        {
            RemoveOperationSections();

            EditOper_pg.ToIni(_settings);
            PPO_EditOper_pg.ToIni(_settings);

            int operationCount = 1;
            var operations = _settings.EnumSections("EditOper_");
            if (operations != null)
            {
                SortOperations(operations);
                for (int k = 0; k < operations.Count; ++k)
                {
                    // The suffix after the second underscore is kept while the number changes.
                    // Example: EditOper_2_Rotate and EditOper_5_TextWatermark become
                    // EditOper_1_Rotate and EditOper_2_TextWatermark, and the new one is number 3.
                    var oldSuffix = operations[k].Substring(operations[k].IndexOfNth("_", 2) + 1);
                    _settings.RenameSection(operations[k], string.Format("EditOper_{0}_{1}", k + 1, oldSuffix));
                }
                operationCount = operations.Count + 1;
            }

            // Each kind writes its own default values into the new section. The three watermark
            // kinds set forPrinting, and the two crop kinds differ only in marginsMode.
            switch (i)
            {
                case ProcId.BarcodeWatermark:
                    var p1 = new Tp_BarcodeWatermark() { forPrinting = true };
                    p1.Set(_settings, string.Format("EditOper_{0}_{1}", operationCount, ProcId.BarcodeWatermark), "");
                    break;
                case ProcId.Crop:
                    new Tp_CropSizeto() { marginsMode = true }.Set(_settings, EditOperationsHelper.MakeSectionName(operationCount, ProcId.Crop), "");
                    break;
                case ProcId.CropCustom:
                    new Tp_CropSizeto() { marginsMode = false }.Set(_settings, EditOperationsHelper.MakeSectionName(operationCount, ProcId.CropCustom), "");
                    break;
                case ProcId.EmptyPages:
                    new Tp_InsertEmptyPages().Set(_settings, EditOperationsHelper.MakeSectionName(operationCount, ProcId.EmptyPages), "");
                    break;
                case ProcId.FillSheet:
                    new Tp_AutoCrop().Set(_settings, EditOperationsHelper.MakeSectionName(operationCount, ProcId.FillSheet), "");
                    break;
                case ProcId.TextWatermark:
                    var p2 = new Tp_TextWatermark() { forPrinting = true };
                    p2.Set(_settings, string.Format("EditOper_{0}_{1}", operationCount, ProcId.TextWatermark), "");
                    break;
                case ProcId.ImageWatermark:
                    var p3 = new Tp_ImageWatermark() { forPrinting = true };
                    p3.Set(_settings, string.Format("EditOper_{0}_{1}", operationCount, ProcId.ImageWatermark), "");
                    break;
                case ProcId.Resize:
                    new Tp_Scale().Set(_settings, EditOperationsHelper.MakeSectionName(operationCount, ProcId.Resize), "");
                    break;
                case ProcId.Rotate:
                    new Tp_RotatePages().Set(_settings, EditOperationsHelper.MakeSectionName(operationCount, ProcId.Rotate), "");
                    break;
            }

            // Only the visible grid is rebuilt from _settings. Its last row, the new operation, is
            // then selected.
            if (IsWatermarksTab)
            {
                EditOper_pg.FromList(GetWatermarkOperations(in _settings));
                EditOper_pg.SelectLastRow();
            }
            else
            {
                PPO_EditOper_pg.FromList(GetPrePrintOperations(in _settings));
                PPO_EditOper_pg.SelectLastRow();
            }
        }

        private void AddTextWatermark_Click(object sender, RoutedEventArgs e)
        {
            AddOperation(ProcId.TextWatermark);
        }
        private void AddImageWatermark_Click(object sender, RoutedEventArgs e)
        {
            AddOperation(ProcId.ImageWatermark);
        }
        private void AddBarcodeWatermark_Click(object sender, RoutedEventArgs e)
        {
            AddOperation(ProcId.BarcodeWatermark);
        }
        private void AddEmptyPages_Click(object sender, RoutedEventArgs e)
        {
            AddOperation(ProcId.EmptyPages);
        }
        private void AddRotate_Click(object sender, RoutedEventArgs e)
        {
            AddOperation(ProcId.Rotate);
        }
        private void AddResize_Click(object sender, RoutedEventArgs e)
        {
            AddOperation(ProcId.Resize);
        }
        private void AddAutoCrop_Click(object sender, RoutedEventArgs e)
        {
            AddOperation(ProcId.FillSheet);
        }
        private void AddCropMargins_Click(object sender, RoutedEventArgs e)
        {
            AddOperation(ProcId.Crop);
        }
        private void AddCropRectangle_Click(object sender, RoutedEventArgs e)
        {
            AddOperation(ProcId.CropCustom);
        }
        private void DeleteOper_btn_Click(object sender, RoutedEventArgs e)
        {
            DeleteSelectedOperation();
        }
        /// <summary>
        /// Deletes the selected row of the visible operations grid and removes its section from
        /// _settings. Returns false when no row was deleted, so the Delete key is then left
        /// unhandled.
        /// </summary>
        private bool DeleteSelectedOperation()
        {
            PropertyGrid view = CurrentOperationsGrid;

            ItemBase item;
            if (view.TryDeleteSelectedRow(out item))
            {
                _settings.RemoveSection(item.Section);
                return true;
            }
            return false;
        }
        /// <summary>
        /// Moves the selected operation up one place, rebinds the grid, selects it again and
        /// renumbers, so that section numbers follow the new order. Nothing happens for the first
        /// row.
        /// </summary>
        private void MoveUp_Click(object sender, RoutedEventArgs e)
        {
            PropertyGrid view = CurrentOperationsGrid;

            ItemBase selected;
            List<ItemBase> ops;
            if (view.TryGetSelectedRow(out selected, out ops))
            {
                int index = ops.IndexOf(selected);
                if (index > 0)
                {
                    ops.Remove(selected);
                    ops.Insert(index - 1, selected);
                    view.FromList(ops);
                    view.SelectRow(selected);
                    RenumberOperations(ops);
                }
            }
        }
        /// <summary>
        /// Moves the selected operation down one place, like MoveUp_Click. Nothing happens for the
        /// last row or when the row isn't found.
        /// </summary>
        private void MoveDown_Click(object sender, RoutedEventArgs e)
        {
            PropertyGrid view = CurrentOperationsGrid;

            ItemBase selected;
            List<ItemBase> ops;
            if (view.TryGetSelectedRow(out selected, out ops))
            {
                int index = ops.IndexOf(selected);
                if (index != -1 && index < ops.Count - 1)
                {
                    ops.Remove(selected);
                    ops.Insert(index + 1, selected);
                    view.FromList(ops);
                    view.SelectRow(selected);
                    RenumberOperations(ops);
                }
            }
        }
        /// <summary>
        /// Renames the given rows' sections to EditOper_1.. in list order, keeping each suffix. All
        /// EditOper_ sections are removed first and both grids are then written back under their
        /// current section names.
        /// </summary>
        private void RenumberOperations(List<ItemBase> operations)
        {
            RemoveOperationSections();
            for (int k = 0; k < operations.Count; ++k)
            {
                var oldSuffix = operations[k].Section.Substring(operations[k].Section.IndexOfNth("_", 2) + 1);
                operations[k].Section = string.Format("EditOper_{0}_{1}", k + 1, oldSuffix);
            }
            EditOper_pg.ToIni(_settings);
            PPO_EditOper_pg.ToIni(_settings);
        }

        private PropertyItemList GetWatermarkOperations(in IniFile from)
        {
            return GetOperations(in from, true);
        }
        private PropertyItemList GetPrePrintOperations(in IniFile from)
        {
            return GetOperations(in from, false);
        }
        /// <summary>
        /// Builds the grid rows for one tab from the EditOper_ sections in number order. The type
        /// is read from the suffix after the second underscore. Barcode, image and text watermarks
        /// go to the watermark tab; rotate, resize, both crops, empty pages and auto crop go to the
        /// pre-print tab. Other types are skipped.
        /// </summary>
        private PropertyItemList GetOperations(in IniFile from, bool watermarks)
        {
            PropertyItemList pil = new PropertyItemList();

            List<string> operations = from.EnumSections("EditOper_");
            if (operations == null) return pil;
            SortOperations(operations);
            foreach (string oper in operations)
            {
                try
                {
                    // A suffix that doesn't parse gives ProcId 0, which no case matches, so that
                    // section is left out of both grids.
                    ProcId filterId = EditOperationsHelper.TryGetProcId(oper.Substring(oper.IndexOfNth("_", 2) + 1), out ProcId id) ? id : 0;

                    if (watermarks)
                    {
                        switch (filterId)
                        {
                            case ProcId.BarcodeWatermark:
                                pil.AddCustomDialogPicker("", oper, "", T._("Barcode watermark"), new CustomDialogData<BarcodeWatermark_PickerControl>(in from, oper, _mainWindow.m_Object));
                                break;
                            case ProcId.ImageWatermark:
                                var imageWatermark = Tp_ImageWatermark.FromIni(from, oper, "");
                                pil.AddImageWatermarkPicker("", oper, "", T._("Image watermark"), imageWatermark);
                                break;
                            case ProcId.TextWatermark:
                                var textWatermark = Tp_TextWatermark.FromIni(from, oper, "");
                                var textPicker = pil.AddTextWatermarkPicker("", oper, "", T._("Text watermark"), textWatermark);
                                // The text watermark editor gets an extra macro group for list
                                // numbering, with a null entry placed before it. Each macro pairs
                                // a label with its token.
                                var macros = new List<Tuple<string, object>>(2);
                                macros.Add(null);
                                macros.Add(new Tuple<string, object>(T._("Numbering for Lists"),
                                    new Tuple<string, object>[]
                                    {
                                        new Tuple<string, object>(T._("Total pages in the List"), "TotalPages"),
                                        new Tuple<string, object>(T._("Consecutive page number in the List"), "ConsecutivePageNo"),
                                        null,
                                        new Tuple<string, object>(T._("Current List number"), "SetNo"),
                                        new Tuple<string, object>(T._("Total number of Lists"), "SetNumber"),
                                    }));
                                textPicker.AdditionalMacros = macros;
                                break;
                            default:
                                break;
                        }
                    }
                    else
                    {
                        switch (filterId)
                        {
                            case ProcId.Rotate:
                                pil.AddCustomDialogPicker("", oper, "", T._("Rotate"), new CustomDialogData<RotatePages_PickerControl>(in from, oper, null));
                                break;
                            case ProcId.Resize:
                                pil.AddCustomDialogPicker("", oper, "", T._("Resize"), new CustomDialogData<ResizePages_PickerControl>(in from, oper, null));
                                break;
                            case ProcId.Crop:
                                pil.AddCustomDialogPicker("", oper, "", T._("Crop margins"), new CustomDialogData<CropPages_PickerControl>(in from, oper, null));
                                break;
                            case ProcId.CropCustom:
                                pil.AddCustomDialogPicker("", oper, "", T._("Crop rectangle"), new CustomDialogData<CropPages_PickerControl>(in from, oper, null));
                                break;
                            case ProcId.EmptyPages:
                                // Empty pages are edited as a two-column table. Each stored entry
                                // becomes one row with the page number it follows and how many
                                // pages it inserts.
                                var tableData = new CustomTable_PickerControl.Data();
                                tableData.ColumnsDescr.Add(new CustomTable_PickerControl.TableColumnDescr { Header = T._("After page"), Width = 50 });
                                tableData.ColumnsDescr.Add(new CustomTable_PickerControl.TableColumnDescr { Header = T._("Number of pages"), Width = -1 });
                                foreach (var item in Tp_InsertEmptyPages.FromIni(from, oper, "").pagesToInsert)
                                {
                                    tableData.Rows.Add(new CustomTable_PickerControl.TableRow { Value = new List<string>() { item.Key.ToString(), item.Value.Count.ToString() } });
                                }
                                // Turns the table back into settings. Rows need exactly two whole
                                // numbers, and other rows are dropped. Each row becomes that many
                                // blank pages (existingPageIndex -1), and a later row with the
                                // same page number replaces an earlier one. Example: ["3", "2"]
                                // gives two blank pages after page 3.
                                tableData.SetToIni = (ini, section) =>
                                {
                                    var emptyPages = new Tp_InsertEmptyPages();
                                    foreach (var row in tableData.Rows)
                                    {
                                        int afterPage, pageCount;
                                        if (row.Value.Count == 2 && int.TryParse(row.Value[0], out afterPage) && int.TryParse(row.Value[1], out pageCount))
                                        {
                                            var pages = new List<Tp_InsertEmptyPages.PageToInsert>();
                                            for (int k = 0; k < pageCount; ++k)
                                            {
                                                pages.Add(new Tp_InsertEmptyPages.PageToInsert { existingPageIndex = -1 });
                                            }
                                            emptyPages.pagesToInsert[afterPage] = pages;
                                        }
                                    }
                                    emptyPages.Set(ini, section, "");
                                };
                                pil.AddCustomDialogPicker("", oper, "", T._("Insert empty pages"), new CustomDialogData<CustomTable_PickerControl>(in from, oper, tableData));
                                break;
                            case ProcId.FillSheet:
                                pil.AddCustomDialogPicker("", oper, "", T._("Auto crop"), new CustomDialogData<AutoCropPages_PickerControl>(in from, oper, null));
                                break;
                            default:
                                break;
                        }
                    }
                }
                catch
                {
                }
            }
            return pil;
        }

        /// <summary>
        /// The Delete key removes the selected operation and marks the key handled only when a row
        /// was actually deleted.
        /// </summary>
        private void SelectedRow_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Delete)
            {
                if (DeleteSelectedOperation())
                {
                    e.Handled = true;
                }
            }
        }
        /// <summary>
        /// Sorts section names by the integer taken between underscores, so EditOper_10_x comes
        /// after EditOper_2_x instead of in text order. If a number doesn't parse, the exception is
        /// swallowed and the list is used in whatever order it has then.
        /// </summary>
        private static void SortOperations(List<string> operations)
        {
            try
            {
                operations.Sort(delegate (string a, string b)
                {
                    return int.Parse(a.Between("_", "_")) - int.Parse(b.Between("_", "_"));
                });
            }
            catch
            {
            }
        }
        private void UpdatePreview(object sender, RoutedEventArgs e)
        {
            RefreshPreview();
        }
        private void UpdateSummaryText(object sender, RoutedEventArgs e)
        {
            RefreshSummaryText();
        }
        /// <summary>
        /// Landscape comes from the orientation combo. The value 2 means yes, and for -1 the answer
        /// comes from the printer's stored DEVMODE bytes. Any other value, an empty DEVMODE or no
        /// selection gives false.
        /// </summary>
        private bool IsLandscape()
        {
            object data = PageOrientation_cbx.SelectedValue;
            if (data is int)
            {
                int orientation = (int)data;
                if (orientation == 2) return true;
                if (orientation == -1)
                {
                    if (!_mainWindow.m_Object.ps.Devmode.IsNullOrEmpty())
                    {
                        var nd = Func.BytesToStructPtr<NativeMethods.DEVMODE>(_mainWindow.m_Object.ps.Devmode);
                        if (nd != null) if (nd.Value.dmOrientation == 2) return true;
                    }
                }
            }

            return false;
        }
        /// <summary>
        /// Same pattern as IsLandscape, for the color combo and the DEVMODE color field.
        /// </summary>
        private bool IsColor()
        {
            object data = ColorMode_cbx.SelectedValue;
            if (data is int)
            {
                int color_mode = (int)data;
                if (color_mode == 1) return true;
                if (color_mode == -1)
                {
                    if (!_mainWindow.m_Object.ps.Devmode.IsNullOrEmpty())
                    {
                        var nd = Func.BytesToStructPtr<NativeMethods.DEVMODE>(_mainWindow.m_Object.ps.Devmode);
                        if (nd != null) if (nd.Value.dmColor == 1) return true;
                    }
                }
            }

            return false;
        }
        /// <summary>
        /// Same pattern as IsLandscape, for the duplex combo and the DEVMODE duplex field.
        /// </summary>
        private bool IsDuplex()
        {
            object data = DuplexMode_cbx.SelectedValue;
            if (data is int)
            {
                int duplex_mode = (int)data;
                if (duplex_mode == 1) return true;
                if (duplex_mode == -1)
                {
                    if (!_mainWindow.m_Object.ps.Devmode.IsNullOrEmpty())
                    {
                        var nd = Func.BytesToStructPtr<NativeMethods.DEVMODE>(_mainWindow.m_Object.ps.Devmode);
                        if (nd != null) if (nd.Value.dmDuplex == 1) return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Returns "all" when the All pages button is checked or undecided. Otherwise it returns
        /// the trimmed range text. Unless _app.m_RoleComparator.iteratorComparator is set, empty or
        /// unparsable text also becomes "all", so only valid ranges are saved.
        /// </summary>
        private string GetPageRange()
        {
            string num;
            if (AllPages_rbt.IsChecked.GetValueOrDefault(true))
            {
                num = "all";
            }
            else
            {
                num = PageRange_edt.Text.Trim();

                if (_app.m_RoleComparator.iteratorComparator) return num;

                List<Tuple<int, int>> val;
                if (num.IsEmpty() || !PageRangeWrapper.FromString(num, int.MaxValue, out val))
                {
                    num = "all";
                }
            }

            return num;
        }
        /// <summary>
        /// Draws the General tab's preview image from orientation, color, duplex, copies, collation
        /// and the pages-per-sheet grid, and then updates the summary text. Nothing happens while
        /// loading is in progress.
        /// </summary>
        private void RefreshPreview()
        {
            if (!_previewEnabled) return;

            int copies_want = (int)Copies_spn.Value;
            CollationMode collation_mode;
            if (Collation_cbx.SelectedValue is CollationMode co_md) collation_mode = co_md;
            else collation_mode = CollationMode.ByDocuments;

            int cells_in_row = 0;
            int cells_in_column = 0;
            var multi_pds = Collage_ctrl.Dialog as MultiplePagesPerSheet_PickerControl;
            if (multi_pds != null)
            {
                var clg = multi_pds.clg;
                if (clg != null && clg.enabled)
                {
                    // Booklet mode is drawn as two pages side by side. A disabled or missing
                    // collage leaves both counts at 0.
                    if (clg.bookletMode)
                    {
                        cells_in_row = 2;
                        cells_in_column = 1;
                    }
                    else
                    {
                        cells_in_row = clg.horPagesOnTheSheet;
                        cells_in_column = clg.verPagesOnTheSheet;
                    }
                }
            }

            var preview = new ValueModel(IsLandscape(), IsColor(), IsDuplex(), copies_want, collation_mode == CollationMode.ByDocuments,
                cells_in_row, cells_in_column);

            Preview_img.BeginInit();
            Preview_img.Source = preview.RegisterSingleton();
            Preview_img.EndInit();
            RefreshSummaryText();
        }
        /// <summary>
        /// Writes the plain-text summary under the preview. With no paper source selected it shows
        /// "?", and "all" is shown as All pages.
        /// </summary>
        private void RefreshSummaryText()
        {
            if (!_previewEnabled) return;

            string page_filter = GetPageRange();

            string sourcetray = (PaperSource_cbx.SelectedItem as System.Windows.Controls.ComboBoxItem)?.Content as string ?? "?";

            int copies_want = (int)Copies_spn.Value;
            int list_times = (int)PrintListTimes_spn.Value;
            bool printCoverPage = PrintCoverPage_cbx.IsChecked.GetValueOrDefault();
            bool printReportPage = PrintReportPage_cbx.IsChecked.GetValueOrDefault();

            Preview_txt.Text =
                string.Format(T._("Copies: {0}\n"), copies_want) +
                string.Format(T._("Print the List of Documents: {0} time(s)\n"), list_times) +
                string.Format(T._("Paper source: {0}\n"), sourcetray) +
                string.Format(T._("Page range: {0}\n"), page_filter == "all" ? T._("All pages") : page_filter) +
                string.Format(T._("Print cover page: {0}\n"), ChangeException(printCoverPage)) +
                string.Format(T._("Print report: {0}"), ChangeException(printReportPage));
        }

        private void RemoveSettingsSection(string section)
        {
            _settings.RemoveSection(section);
        }
        /// <summary>
        /// Turns a flag into the Yes or No text used in the summary.
        /// </summary>
        internal static string ChangeException(bool value) { return value ? T._("Yes") : T._("No"); }
    }
}
