/*
 * Rewrites a simple ini file list in place into a "FileList-PC" layout, picks printers for load
 * balancing, loads paths or saved entries into FileList, and tracks the window's working state.
 * The loading loop in CalculateWrapper checks ConcatStatus before each item, so MapWrapper can
 * stop it by switching the state to FAbortLoading. CalculateWrapper gives each file to
 * CompareWrapper through PageImporterDef; CompareWrapper applies the exclude and include masks and
 * adds to FileList. SetupStatus is the single place m_Tokenizer changes, and it raises the change
 * notifications that refresh the bindings which depend on that state.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Threading;

using Utils;
using Utils.Controls;

using TaskProcessor.Communicator;

using PrintConductor.Common;
using PrintConductor.Definitions;
using PrintConductor.Classes;


namespace PrintConductor.Structs
{
    /// <summary>
    /// Interaction logic for Advisor
    /// </summary>
    public partial class Advisor: INotifyPropertyChanged
    {

        #region Wrappers' extension

        #region Build file list from the settings in ini

        /// <summary>
        /// Loads the ini at value, turns each input section I1..In into an output section F_k, and
        /// saves the result back over the same path. A wildcard entry expands into one F_ section
        /// per matching file, so k can run ahead of the input index. For example, with three items
        /// where I1 matches three files, I1 gives F_0, F_1 and F_2, and I2 becomes F_3. An entry
        /// whose wildcard matches nothing still uses up its F_ number, because resNo is advanced in
        /// the loop header.
        /// </summary>
        private Utils.RC ComputeWrapper(string value)
        {
            #region Check input file
            var  iniFile_input = new Utils.IniFile();

            // A file that can't be read returns Err_ReadFile, and nothing is written.
            if (!iniFile_input.LoadFromFile(value))
                return Utils.RC.Err_ReadFile;

            // A missing or zero Items key counts as a malformed list, and the file is left
            // untouched.
            int itemsNo = iniFile_input.GetInt("FileList", "Items", 0);
            if (itemsNo == 0)
                return Utils.RC.Err_ChkFmtFile;
            #endregion

            var outIni = new IniFile();
            string outSection = "FileList-PC";
            outIni.SetFloat(outSection, "FLVersion", 7.0m);
            // This is provisional; it is replaced at the end by the real section count, which
            // includes expanded wildcard entries.
            outIni.SetInt(outSection, "Items", itemsNo);

            int resNo = 0;

            for (int i = 0; i < itemsNo; i++, resNo++)
            {
                // Input sections are numbered from 1 and output sections from 0.
                string iniSection  = String.Format("I{0}", i + 1);
                String iniSect_res = String.Format("F_{0}", resNo);

                String str_value;

                #region File (file, wild card)
                string fileName = iniFile_input.GetString(iniSection, "file", "").Trim();
                // A "pause" entry (any letter case) becomes a section with only Type=Pause; none
                // of its other keys are read.
                if (fileName.Equals("pause", StringComparison.InvariantCultureIgnoreCase))
                {
                    outIni.SetString(iniSect_res, "Type", "Pause");
                    continue;
                }


                // Names starting with "http" are never treated as wildcards, so a URL with '*' or
                // '?' is kept as a literal path.
                bool is_http = fileName.StartsWith("http", StringComparison.InvariantCultureIgnoreCase);
                List<string> otherFiles = null;

                if (!is_http && fileName.IsWildCard())
                {
                    // The first match becomes this entry's Path, and the rest are kept in
                    // otherFiles, which are cloned from this section after all its settings are
                    // written.
                    var files = LongDirectory.GetWildcardFiles(LongPath.GetDirectoryName(fileName), LongPath.GetFileName(fileName),
                        m_Event.recurseSubfolders ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);

                    // No match means no output section at all for this entry.
                    if (files.IsNullOrEmpty())
                        continue;

                    fileName = files[0];
                    if (files.Count > 1)
                        otherFiles = files.GetRange(1, files.Count - 1);
                }

                outIni.SetStrings(iniSect_res, "Type", new[] { "File", "Waiting" });
                outIni.SetString(iniSect_res, "Path", fileName);

                // This is set by every override that gets written, and it decides
                // HasSeparateSettings below.
                bool extra_filled = false;
                #endregion

                #region Copies

                {
                    // Any value Int32.TryParse accepts is written unchanged, including zero or
                    // negative counts; text that does not parse is ignored.
                    str_value = iniFile_input.GetString(iniSection, "copies", "").Trim();
                    int tmpInt;
                    if (!str_value.IsNullOrEmpty() && Int32.TryParse(str_value, out tmpInt))
                    {
                        outIni.SetInt(iniSect_res, "Copies", tmpInt);
                        extra_filled = true;
                    }
                }
                #endregion

                #region Duplex

                {
                    str_value = iniFile_input.GetString(iniSection, "duplex", "").Trim().ToLowerInvariant();
                    DuplexMode dplxValue;

                    if (!str_value.IsNullOrEmpty())
                    {
                        // -1 marks an unrecognised value, so nothing is written for it.
                        dplxValue = (DuplexMode)(-1);
                        switch (str_value)
                        {
                            case "simplex":
                                dplxValue = DuplexMode.OneSided;
                                break;

                            case "vertical":
                                dplxValue = DuplexMode.TwoSidedLongEdge;
                                break;

                            case "horizontal":
                                dplxValue = DuplexMode.TwoSidedShortEdge;
                                break;

                            default:
                                // Other wording is matched by substring: "two sided long edge"
                                // gives TwoSidedLongEdge. "long" is tested first, so a value
                                // containing both words maps to long edge.
                                if (str_value.Contains("long"))
                                {
                                    dplxValue = DuplexMode.TwoSidedLongEdge;
                                } else
                                if (str_value.Contains("short"))
                                {
                                    dplxValue = DuplexMode.TwoSidedShortEdge;
                                }
                                break;
                        }

                        if (dplxValue != (DuplexMode)(-1))
                        {
                            outIni.SetInt(iniSect_res, "DuplexMode", (int)dplxValue);
                            extra_filled = true;
                        }
                    }
                }
                #endregion

                #region Orintation

                {
                    str_value = iniFile_input.GetString(iniSection, "orientation", "").Trim().ToLowerInvariant();
                    PageOrientation orientValue;
                    if (!str_value.IsNullOrEmpty())
                    {
                        // Only "portrait" and "landscape" are recognised; any other text stays
                        // NotSet and is dropped.
                        orientValue = PageOrientation.NotSet;
                        switch (str_value)
                        {
                            case "portrait":
                                orientValue = PageOrientation.Portrait;
                                break;

                            case "landscape":
                                orientValue = PageOrientation.Landscape;
                                break;
                        }

                        if (orientValue != PageOrientation.NotSet)
                        {
                            outIni.SetInt(iniSect_res, "PageOrientation", (int)orientValue);
                            extra_filled = true;
                        }
                    }
                }
                #endregion

                #region  Pages

                {
                    str_value = iniFile_input.GetString(iniSection, "pages", "").Trim();
                    if (!str_value.IsNullOrEmpty())
                    {
                        // The page range is copied verbatim; its syntax is not checked here.
                        outIni.SetString(iniSect_res, "PageRange", str_value);
                        extra_filled = true;
                    }
                }
                #endregion

                #region Check TrayName, PaperSize, Color

                str_value = iniFile_input.GetString(iniSection, "trayname", "").Trim();
                if (!str_value.IsNullOrEmpty())
                {
                    // The tray name is compared case-insensitively with the names in
                    // m_Event.ps.PaperSources, and the matching key is stored as the ID. The first
                    // match wins, and an unknown name writes nothing.
                    foreach (var pair in m_Event.ps.PaperSources)
                    if (pair.Value.Equals(str_value, StringComparison.InvariantCultureIgnoreCase))
                    {
                        outIni.SetInt(iniSect_res, "SourceTrayID", pair.Key);
                        extra_filled = true;
                        break;
                    }
                }

                str_value = iniFile_input.GetString(iniSection, "papersize", "").Trim();
                if (!str_value.IsNullOrEmpty())
                {
                    // Paper sizes are resolved the same way against m_Event.ps.PaperSizes; only
                    // the numeric key is saved.
                    foreach (var pair in m_Event.ps.PaperSizes)
                    if (pair.Value.Equals(str_value, StringComparison.InvariantCultureIgnoreCase))
                    {
                        outIni.SetInt(iniSect_res, "PaperSizeID", pair.Key);
                        extra_filled = true;
                        break;
                    }
                }

                str_value = iniFile_input.GetString(iniSection, "color", "").Trim().ToLowerInvariant();
                if (!str_value.IsNullOrEmpty())
                {
                    // Only "color" and "grayscale" are accepted; anything else leaves the -1
                    // marker and is skipped.
                    var clrMode = (PrinterColorMode) (-1);

                    switch (str_value)
                    {
                        case "color":
                            clrMode = PrinterColorMode.Color;
                            break;

                        case "grayscale":
                            clrMode = PrinterColorMode.Grayscale;
                            break;
                    }

                    if (clrMode != (PrinterColorMode)(-1))
                    {
                        outIni.SetInt(iniSect_res, "ColorMode", (int)clrMode);
                        extra_filled = true;
                    }
                }
                #endregion

                #region  Collage

                {
                    str_value = iniFile_input.GetString(iniSection, "collage_xy", "").Trim().ToLowerInvariant();
                    if (!str_value.IsNullOrEmpty())
                    {
                        // Booklet
                        if (str_value.Equals("booklet", StringComparison.InvariantCultureIgnoreCase))
                        {
                            // Booklet is written as a fixed 2 by 1 collage with bookletMode on,
                            // stored in the sub-section "F_n.PagesCollage".
                            new Tp_PagesCollage {enabled = true, bookletMode = true, horPagesOnTheSheet = 2, verPagesOnTheSheet = 1}.Set(outIni, iniSect_res + ".PagesCollage");

                            extra_filled = true;
                        }else
                        // x by y
                        if (str_value.Contains("x"))
                        {
                            // "2x3" gives 2 pages across and 3 down. "2x3x4" splits into three
                            // parts and is ignored, as is any part that is not an integer.
                            var tmpStrArray = str_value.Split('x');
                            int tmpInt1, tmpInt2;

                            if (tmpStrArray != null     &&
                                tmpStrArray.Length == 2 &&
                                Int32.TryParse(tmpStrArray[0], out tmpInt1) && Int32.TryParse(tmpStrArray[1], out tmpInt2)
                            )
                            {
                                new Tp_PagesCollage {enabled = true, horPagesOnTheSheet = tmpInt1, verPagesOnTheSheet = tmpInt2}.Set(outIni, iniSect_res + ".PagesCollage");

                                extra_filled = true;
                            }
                        }
                    }
                }
                #endregion

                #region  Custom text

                {
                    // Each key name EnumNames reports for the "customtext" prefix is copied, so an
                    // entry can carry several custom texts.
                    List<string> enumCustomText = iniFile_input.EnumNames(iniSection, "customtext");
                    if (enumCustomText != null)
                    {
                        foreach(var customItem in (enumCustomText))
                        {
                            str_value = iniFile_input.GetString(iniSection, customItem, "").Trim();

                            // Keys whose value is blank are skipped and don't count as an
                            // override.
                            if (!string.IsNullOrWhiteSpace(str_value))
                            {
                                // A key "customtext2" keeps its trailing "2", giving
                                // "CustomText2"; the bracketed form is handled just below.
                                string ct_Suffix = customItem.TrimStart("customtext", true, StringComparison.OrdinalIgnoreCase);
                                if (ct_Suffix.StartsWith("(")){/// customtext(aaa) -> _aaa

                                    ct_Suffix = "_" + ct_Suffix.TrimStart("(", true, StringComparison.OrdinalIgnoreCase).TrimEnd(")", true, StringComparison.OrdinalIgnoreCase);
                                }

                                outIni.SetString(iniSect_res, "CustomText" + ct_Suffix, str_value);

                                extra_filled = true;
                            }
                        }
                    }
                }
                #endregion

                if (extra_filled){
                    outIni.SetBool(iniSect_res, "HasSeparateSettings", true);
                }

                if (!otherFiles.IsNullOrEmpty())
                {
                    // The finished section is serialised once and used as a template. Every extra
                    // file gets the same settings, including HasSeparateSettings, and only its
                    // Path differs.
                    var serialized_data = outIni.Clone(iniSect_res).ToString();

                    foreach (var file in otherFiles)
                    {
                        // Pre-incrementing the shared counter makes the next input section
                        // continue numbering after the last extra file.
                        String iniSect_res_add = String.Format("F_{0}", ++resNo);

                        // The copy goes through IniFileEx so its section can be renamed before it
                        // is merged into outIni.
                        var explodedIni = IniFileEx.FromString(serialized_data);
                        explodedIni.RenameSection(iniSect_res, iniSect_res_add);

                        explodedIni.SetString(iniSect_res_add, "Path", file);

                        outIni.Add(IniFile.FromString(explodedIni.ToString()), true);
                    }
                }
            }

            // The count is every section except the FileList-PC header, so it covers pauses and
            // expanded files regardless of gaps in F_ numbering.
            outIni.SetInt(outSection, "Items", outIni.GetSectionCount() - 1);

            // Saving overwrites the input file that was read at the start.
            return outIni.SaveToFile(value) ? Utils.RC.Success : Utils.RC.Err_WriteFile;
        }

        #endregion



        #region Utils

        /// <summary>
        /// The setter ignores the value it is given and only raises the change notification, so
        /// assigning anything makes the binding re-read _Specification.enabled.
        /// </summary>
        public Visibility LoadBalancingVisible
        {
            get { return _Specification.enabled ? Visibility.Visible : Visibility.Collapsed; }
            set { OnPropertyChanged("LoadBalancingVisible"); }
        }

        /// <summary>
        /// This is the inverse of LoadBalancingVisible and uses the same notify-only setter.
        /// </summary>
        public Visibility LoadBalancingHidden
        {
            get { return _Specification.enabled ? Visibility.Collapsed : Visibility.Visible; }
            set { OnPropertyChanged("LoadBalancingHidden"); }
        }

        /// <summary>
        /// This is true when a printer may be picked only once, matching the Except filter in
        /// ListWrapper that removes selected printers from the available list.
        /// </summary>
        public bool MoveFromLeft {
            get { return !_Specification.allowTheSamePrinterMultipleSelect;}
        }

        /// <summary>
        /// Refills _Token.available from the installed printers and binds the printer picker to it.
        /// When no printers are installed it returns before touching the token, leaving the
        /// previous lists as they were.
        /// </summary>
        private void ListWrapper()
        {
            var wrapper = new ComposerStatusSchema();
            wrapper._GetterStatus = this;

            var tmp_list = PrinterWrapper.GetInstalledPrinters();

            if (tmp_list.IsNullOrEmpty())
            {
                return;
            }


            // userData has to be assigned before TryGetFromUserData below reads it.
            SelectPrinters_cdp.Dialog.userData = _Token;

            // Names are mapped through ResetAuthentication before the Except comparison against
            // _Token.selected, so both lists hold values of the same form.
            var list = tmp_list.Select(DispatcherImporterDef.iteratorStatus.ResetAuthentication).ToList();

            _Token.available.Clear();

            if (_Specification.allowTheSamePrinterMultipleSelect)
            {
                _Token.available.AddRange(list);
            } else {
                // Except also removes duplicates from the result, so each printer that isn't
                // already selected appears once.
                _Token.available.AddRange(list.Except(_Token.selected).ToList());
            }

            // Prepare and initialize control
            wrapper.RateAuthentication();

            Utils.Controls.CustomDialogPickerBase _cdpBase = SelectPrinters_cdp.Dialog;
            // If the dialog is not a SublistSelection_PickerControl, the cast gives null and the
            // handler and refresh are skipped.
            wrapper.parserStatus = _cdpBase as Utils.Controls.SublistSelection_PickerControl;

            if (wrapper.parserStatus != null)
            {
                wrapper.parserStatus.TryGetFromUserData();

                SelectPrinters_cdp.ValueChanged += wrapper.PublishAuthentication;

                SelectPrinters_cdp.RefreshGUI();
            }
        }

        internal void ManageWrapper()
        {
            // Sends the selected printers back to _Specification, each mapped through
            // SetAuthentication, the counterpart of the mapping in ListWrapper.
            _Specification.SetPrinters(_Token.selected.Select(DispatcherImporterDef.iteratorStatus.SetAuthentication).ToList());
            return;
        }


        /// <summary>
        /// Returns false, and leaves the current printer unchanged, when load balancing is off, its
        /// list is empty or no next printer can be chosen. Only the last two cases are logged.
        /// </summary>
        internal bool MoveWrapper()
        {
            if (!_Specification.enabled)
                return false;

            if (_Specification.IsEmpty())
            {
                m_Utils.Warning("Load balancing: list of printers is empty");
                return false;
            }

            Tuple<string, byte[]> entry;
            if (!_Specification.TryGetNextPrinter(out entry))
            {
                if (_Specification.ErrorDetails.IsNullOrEmpty())
                {
                    m_Utils.Error("Load balancing: can't determine next printer");
                } else {
                    m_Utils.Error("Load balancing: can't determine next printer" +'\n'+ _Specification.ErrorDetails);
                }

                return false;
            }

            // Change the current printer
            m_Event.ps.PrinterName = entry.Item1;

            // Update GUI
            SelectPrinters_cdp.ShowCustomTitle(entry.Item1);
            // DoEvents lets the new title paint before printing continues on this thread.
            Utils.Func.DoEvents();

            // Log the choice
            if (_Specification.Details.IsNullOrEmpty())
            {
                // The whole tuple is formatted, so the log shows both of its items and not only
                // the printer name.
                m_Utils.Info(String.Format("Load balancing choice: \"{0}\"", entry));
            } else {
                // Details are traced under the info record; the returned token must be passed to
                // RestoreOutput, or later messages keep nesting under it.
                var token = m_Utils.RedirectOutputTo(m_Utils.NewRec_Info(String.Format("Load balancing choice: \"{0}\"", entry)));
                m_Utils.Trace(_Specification.Details);
                m_Utils.RestoreOutput(token);
            }

            return true;
        }

        #endregion



        #region List operations

        /// <summary>
        /// The getter shows the panel only while loading and only when _Descriptor is set. The
        /// setter stores that flag and toggles the indeterminate progress bar.
        /// </summary>
        public Visibility LoadFilesPanelVisible
        {
            get {
                if ((ConcatStatus() == FilterStrategySerializer.FLoading) &&  _Descriptor){
                        return Visibility.Visible;
                }

                return Visibility.Collapsed;
            }

            set {
                _Descriptor                   = (value == Visibility.Visible);
                LoadFilesPanel_prg.IsIndeterminate = _Descriptor;
                OnPropertyChanged("LoadFilesPanelVisible");
            }
        }

        /// <summary>
        /// Handler that stops loading: it hides the panel and sets FAbortLoading, which
        /// CalculateWrapper checks before each item. DoEvents processes pending messages right
        /// away.
        /// </summary>
        private void MapWrapper(object sender, RoutedEventArgs e)
        {
            if (ConcatStatus() == FilterStrategySerializer.FLoading)
            {
                this.LoadFilesPanelVisible = Visibility.Collapsed;
                SetupStatus(FilterStrategySerializer.FAbortLoading);

                Utils.Func.DoEvents();
            }
        }

        #endregion



        #region Adding element into a list

        /// <summary>
        /// Loads items into FileList and returns the number loaded. When T is string, caller holds
        /// paths, and folders go to RegisterAuthentication while files go to SearchAuthentication.
        /// Any other T is treated as a List&lt;InfoImporterDef&gt; of saved entries. field and
        /// position are handed to the wrapper unchanged.
        /// </summary>
        private int CalculateWrapper<T>(CompatSettingNameValues settingValues, IEnumerable<T> caller, List<string> field = null, int position = default(int))
        {
            var wrapper = new PageImporterDef<T>();
            wrapper.configStatus       = this;
            wrapper.m_QueueStatus        = field;
            wrapper._TaskStatus = position;
            wrapper._ParameterStatus  = settingValues;
            wrapper.m_ExporterStatus         = new TokenizerImporterDef();

            // The view is detached during the bulk add and reattached at the end, whether loading
            // succeeds, aborts or throws.
            SetupStatus(FilterStrategySerializer.FLoading);
            FileList_view.DataContext = null;

            wrapper._InvocationStatus = DateTime.Now;
            try
            {
                if (typeof (T) == typeof (String))
                {
                    foreach (String fileName in caller as IEnumerable<string>)
                    {
                        // An abort stops at the next item, and files already added stay in the
                        // list.
                        if (ConcatStatus() == FilterStrategySerializer.FAbortLoading)
                            break;

                        if (fileName.FolderExists())
                        {
                            wrapper.RegisterAuthentication(fileName);
                        }
                        else {
                            wrapper.SearchAuthentication(fileName);
                        }
                    }
                }
                else
                {
                    foreach (InfoImporterDef fileInfo in caller as List<InfoImporterDef>)
                    {
                        if (ConcatStatus() == FilterStrategySerializer.FAbortLoading)
                            break;

                        // Pause markers are rebuilt as list entries without a file lookup.
                        if (fileInfo._ListenerWrapper == VisitorWrapper.DataBarDirectionValues.Pause)
                        {
                            FileList.Add(VisitorWrapper.FlushSingleton());
                        }
                        else if (fileInfo._ListenerWrapper == VisitorWrapper.DataBarDirectionValues.Paused)
                        {
                            FileList.Add(VisitorWrapper.UpdateSingleton(fileInfo.m_ParserWrapper));
                        }
                        else {
                            Archive.Entry arcEntry = null;
                            // An archive entry is built only for items that came from an archive,
                            // so that SearchAuthentication reads the file from the archive instead
                            // of the disk.
                            if (!fileInfo.getterWrapper.IsNullOrEmpty())
                            {
                                arcEntry = new Archive.Entry
                                {
                                    path       = fileInfo.m_ParserWrapper,
                                    archive    = fileInfo.getterWrapper,
                                    duplicateIndex = fileInfo._ExporterWrapper,
                                    size        = fileInfo.m_QueueWrapper,
                                    lastModifiedTime = fileInfo.m_TaskWrapper,
                                    mailDeliveryTime = fileInfo._FactoryWrapper
                                };
                            }

                            // -1 means the item was not added; otherwise the saved per-item state
                            // is copied onto the new entry.
                            int pos = wrapper.SearchAuthentication(fileInfo.m_ParserWrapper, arcEntry, false, fileInfo);
                            if (pos != -1)
                            {
                                FileList[pos].DefineReg(fileInfo.configWrapper);
                                // Only a positive saved value replaces the one the new entry was
                                // created with.
                                if (fileInfo._ComparatorWrapper > 0)
                                    FileList[pos].consumerWrapper = fileInfo._ComparatorWrapper;
                                FileList[pos].m_SchemaWrapper = fileInfo._InitializerWrapper;

                                FileList[pos].m_WrapperStrategy       = fileInfo.mockWrapper;
                                FileList[pos]._StateWrapper = fileInfo.m_SerializerWrapper;
                                FileList[pos].m_ObjectWrapper     = fileInfo.m_ParameterWrapper;
                                FileList[pos].m_BridgeWrapper = fileInfo.m_WriterWrapper;
                                if (fileInfo._DefinitionWrapper != null)
                                    FileList[pos].methodStrategy = fileInfo._DefinitionWrapper;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                var errRec = m_Utils.RedirectOutputTo(m_Utils.NewRec_Error("Error loading files"));
                m_Utils.Error(ex.ToString());
                m_Utils.RestoreOutput(errRec);
            }

            FileList_view.DataContext = FileList;
            LoadFilesPanelVisible        = Visibility.Collapsed;

            // The state returns to FNone after an abort as well.
            SetupStatus(FilterStrategySerializer.FNone);

            // Write load stats to log
            if (wrapper.m_ExporterStatus.schemaImporter != wrapper.m_ExporterStatus.m_ProcImporter)
            {
                this.Dispatcher.BeginInvoke(DispatcherPriority.ContextIdle, new Action(wrapper.ResolveAuthentication));

                m_Utils.Info(String.Format("{0} file(s) attempt to load. Successfully loaded {1} file(s)", wrapper.m_ExporterStatus.schemaImporter, wrapper.m_ExporterStatus.m_ProcImporter));

                if (wrapper.m_ExporterStatus.interpreterStatus > 0)
                {
                    m_Utils.Warning(String.Format("{0} file(s) are not found", wrapper.m_ExporterStatus.interpreterStatus));
                }

                // Failures that are not "not found" are counted separately: 10 attempted, 6 loaded
                // and 3 not found give 1 not loaded.
                int tmp_failedCount = wrapper.m_ExporterStatus.schemaImporter - (wrapper.m_ExporterStatus.m_ProcImporter + wrapper.m_ExporterStatus.interpreterStatus);
                if (tmp_failedCount > 0)
                {
                    m_Utils.Warning(String.Format("{0} file(s) not loaded", tmp_failedCount));
                }
            }

            if (wrapper.m_ExporterStatus._StrategyStatus > 0)
            {
                // At most the first 10 prohibited names are listed. With exactly 11, "..." and the
                // 11th name are added; with more, only the first 10 appear.
                int d_tmp1 = Math.Min(wrapper.m_ExporterStatus.modelStatus.Count, 10);
                string final_tmp1 = null;

                for (int i = 0; i < d_tmp1; i++)
                {
                    final_tmp1 += wrapper.m_ExporterStatus.modelStatus[i] + '\n';
                }

                if (wrapper.m_ExporterStatus.modelStatus.Count == 11)
                {
                    final_tmp1 += "...\n" + wrapper.m_ExporterStatus.modelStatus[10];
                }

                m_Utils.WarningWithDetails(String.Format("{0} file(s) of a prohibited type were not loaded", wrapper.m_ExporterStatus._StrategyStatus), final_tmp1);
            }

            return wrapper.m_ExporterStatus.m_ProcImporter;
        }
        #endregion



        #region Fill statistics

        /// <summary>
        /// Returns true when the file must be skipped, judged on its file name only. A match
        /// against any mask in creator.m_ParamsStrategy always skips it. Otherwise, when
        /// includeFilesMask is given, the file is skipped unless some mask matches; with no include
        /// list it is kept. For example, with includes of "*.pdf", "a.docx" is skipped.
        /// </summary>
        private bool CallWrapper(string first, in List<string> includeFilesMask)
        {
            string fileName = LongPath.GetFileName(first);

            foreach (var mask_name in creator.m_ParamsStrategy)
            if (fileName.IsMatchFilenameWithWildCards(mask_name))
                return true;

            if (includeFilesMask != null){
                foreach (string mask_name in includeFilesMask)
                if (fileName.IsMatchFilenameWithWildCards(mask_name))
                    return false;

                return true;
            }

            return false;
        }


        /// <summary>
        /// Checks one path and adds it to FileList, reporting the app id from CanPrintFile and the
        /// new index through the out values. Every failure returns an error code and leaves
        /// outWavePos at -1.
        /// </summary>
        private RC CompareWrapper(String value, out AppId outCanConvert, out int outWavePos, in List<string> includeFilesMask, int index, in Archive.Entry arcEntry,
            in InfoImporterDef info
            )
        {
            // These defaults are what callers see on every early return.
            outCanConvert = (AppId) (-1);
            outWavePos = -1;

            if (CallWrapper(value, in includeFilesMask))
                return RC.Err_FileWasExcludedByMask;


            FileType     fileType;
            RC outError;

            if (!m_Event.CanPrintFile(value, out fileType, out outCanConvert, out outError))
            {
                return outError;
            }


            #region Add file


            VisitorWrapper item;


            try
            {
                if (arcEntry == null)
                {
                    LongFileInfo fileInfo;
                    // The return value is not checked; the Exists test below decides whether the
                    // file is there.
                    LongFileInfo.TryGetFileInfo(value, out fileInfo);

                    if (!fileInfo.Exists)
                        return RC.Err_NotExistsFileOrFolder;

                    item = new VisitorWrapper(fileType, fileInfo, index);

                    // A saved entry that had failed keeps its error text after reloading.
                    if (info != null && info.mockWrapper == VisitorWrapper.Status.Error)
                    {
                        item.m_RepositoryWrapper = info.invocationWrapper;
                    }

                    //MSG
                    if ((item.connectionWrapper == FileType.Msg || item.connectionWrapper == FileType.Eml) && IsMailDeliveryTimeVisible)
                    {
                        if (info != null)
                        {
                            if (info._FactoryWrapper.HasValue)
                            {
                                item.m_MapperWrapper = info._FactoryWrapper.Value;
                            }
                        } else
                        if (item.m_MapperWrapper == DateTime.MinValue)
                        {
                            item.m_MapperWrapper = DisableWrapper(value);
                        }
                    }
                }
                else
                {
                    item = new VisitorWrapper(fileType, arcEntry);
                }
            }
            catch
            {
                // Any exception while building the item is reported as a path error.
                return RC.Err_FilePath;
            }

            int conter_old = FileList.Count;
            FileList.Add(item);

            // No add because already stored
            if (FileList.UniqueContent && (FileList.Count == conter_old))
            {
                return RC.Err_ListHasDuplicates;
            }

            // The item was appended, so its index is the last one.
            outWavePos = FileList.Count - 1;
            return RC.Success;
            #endregion
        }

        /// <summary>
        /// Reads the MSG metadata and returns the delivery time in local time, or DateTime.MinValue
        /// when the metadata call fails, the key is missing or the value is invalid. The stored
        /// value is a DateTime binary form for FromBinary, which throws on invalid input; the empty
        /// catch absorbs that. It also sets the loading panel flag, though the panel only shows
        /// while the state is FLoading.
        /// </summary>
        public DateTime DisableWrapper(string last){
            Dictionary<string, string> tmp_metaData = null;

            LoadFilesPanelVisible = Visibility.Visible;

            List<string> tmp_names = null;
            if (m_Event.GetFileMetadata(last, ref tmp_names, "MSG", ref tmp_metaData, false) == RC.Success)
            {
                long binaryDate;
                try
                {
                    if ((tmp_metaData != null)                                                     &&
                              tmp_metaData.ContainsKey("MSG.MessageDeliveryTime")                  &&
                                Int64.TryParse(tmp_metaData["MSG.MessageDeliveryTime"], out binaryDate)
                    ) {
                        DateTime connector = DateTime.FromBinary(binaryDate);
                        return connector.ToLocalTime();
                    }
                }
                catch {}
            }

            return DateTime.MinValue;
        }


        /// <summary>
        /// Returns true as soon as a metadata dictionary is obtained, even if it has no subject or
        /// date; those outputs then stay null. The if statement governs the whole try block, so a
        /// failed metadata call goes straight to the false return.
        /// </summary>
        internal bool ResetWrapper(String reference, out DateTime? deliveryTime, out string subject)
        {
            deliveryTime    = null;
            subject = null;

            Dictionary<String, String> metaData = null;
            LoadFilesPanelVisible = Visibility.Visible;

            List<string> names = null;
            if (m_Event.GetFileMetadata(reference, ref names, "MSG", ref metaData, false) == RC.Success)
            try
            {
                if (metaData != null)
                {
                    if (metaData.ContainsKey("MSG.Subject"))
                        subject = metaData["MSG.Subject"];
                    long binDate;
                    if (metaData.ContainsKey("MSG.MessageDeliveryTime") && Int64.TryParse(metaData["MSG.MessageDeliveryTime"], out binDate))
                    {
                        var tmp_deliveryTime = DateTime.FromBinary(binDate);
                        deliveryTime = tmp_deliveryTime.ToLocalTime();
                    }

                    return true;
                }
            }
            catch {}

            return false;
        }



        /// <summary>Property support for INotifyPropertyChanged interface.
        /// Fires a property changed event to update the UI.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// A null name makes WPF bindings re-read every property of this object.
        /// </summary>
        internal virtual void OnPropertyChanged(string last = null){
            if (PropertyChanged != null){
                PropertyChanged(this, new PropertyChangedEventArgs(last));
            }
        }

        #endregion




        #region Setting ini extension
        #endregion
        #endregion




        #region Wrappers' call

        /// <summary>
        /// Creates m_Proxy on first use and then returns the same instance. It is built directly
        /// when the application dispatcher can be accessed from the current thread; otherwise the
        /// call is marshalled with a blocking Invoke through ExcludeImporter.
        /// </summary>
        private PublisherStrategy ChangeStatus(){
            if (m_Proxy == null)
            {
                if(Application.Current.Dispatcher.CheckAccess())
                {
                    InsertImporter();
                } else {
                    this.Dispatcher.Invoke(ExcludeImporter);
                }
            }

            return m_Proxy;
        }



        #region List operations

        /// <summary>
        /// The collection lives in creator.m_SerializerStrategy. The setter assigns only when the
        /// reference differs and raises no change notification.
        /// </summary>
        public ObservableUniqueCollection<VisitorWrapper> FileList
        {
            get
            {
                return creator.m_SerializerStrategy;
            }
            private set
            {
                if (creator.m_SerializerStrategy != value)
                {
                    creator.m_SerializerStrategy = value;
                }
            }
        }

        /// <summary>
        /// Visible for any state other than the enum's default while the list is empty.
        /// </summary>
        public Visibility Visibility_0
        {
            get
            {
                if (ConcatStatus() != default(FilterStrategySerializer)  &&  FileList.Count <= 0) {
                    return Visibility.Visible;
                }

                return Visibility.Collapsed;
            }
        }


        /// <summary>
        /// Reads m_Tokenizer, the working state that SetupStatus writes.
        /// </summary>
        public FilterStrategySerializer ConcatStatus() {
            return this.m_Tokenizer;
        }

        /// <summary>
        /// Moves to a new state. FCleaning is final: once reached, later calls return at once, and
        /// entering it runs PostWrapper without raising notifications. Leaving FPrinting resets the
        /// progress value to 0. VisitStrategy and ChangeStrategy run only on the transition into
        /// and out of FPrintPause, not when the same state is set again.
        /// </summary>
        public void SetupStatus(FilterStrategySerializer def)
        {
            if (m_Tokenizer == FilterStrategySerializer.FCleaning){
                return;
            }

            if (m_Tokenizer == FilterStrategySerializer.FPrinting && def != FilterStrategySerializer.FPrinting) {
                m_Policy.ProgressValue = 0;
            }


            if (m_Tokenizer != FilterStrategySerializer.FPrintPause && def == FilterStrategySerializer.FPrintPause)
            {
                VisitStrategy();
            } else
                if (m_Tokenizer == FilterStrategySerializer.FPrintPause && def != FilterStrategySerializer.FPrintPause)
                {
                    ChangeStrategy();
                }


            m_Tokenizer = def;

            if (m_Tokenizer == FilterStrategySerializer.FCleaning)
            {
                PostWrapper();
                return;
            }


            // As written, the taskbar shows Paused while printing and Normal in every other state.
            m_Policy.ProgressState = (m_Tokenizer == FilterStrategySerializer.FPrinting) ? System.Windows.Shell.TaskbarItemProgressState.Paused : System.Windows.Shell.TaskbarItemProgressState.Normal;

            // These names are the bound properties whose values depend on the state, so the UI
            // re-reads them after each change.
            OnPropertyChanged("IsUserActivityEnabled");
            OnPropertyChanged("IsStartStopButtonEnabled");
            OnPropertyChanged("CanUpdateNonEmptyList");

            OnPropertyChanged("SBInfo_Status");
            OnPropertyChanged("SBInfo_List");

            OnPropertyChanged("DnDVisible");

            OnPropertyChanged("StartStopBtnProperty");
            OnPropertyChanged("StartBtnText_ToolTip");

            // The picker title and content are refreshed only while creator.m_ComparatorStrategy
            // is enabled.
            if (creator.m_ComparatorStrategy.enabled)
            {
                SelectPrinters_cdp.RefreshGUI();
            }
        }
        #endregion
        #endregion
    }
}
