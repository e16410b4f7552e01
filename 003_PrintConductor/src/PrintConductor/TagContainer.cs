/*
 * Moves the program's settings between an INI-style store (the AppSettings base) and the live
 * fields reached through the running application's m_RoleComparator. The Load variants fill the
 * store from a file or from text, then FlushAlgo copies values out to the live fields and
 * substitutes defaults when loading failed. TestProperty works in the other direction: it clears
 * the store and rewrites it from the live fields, and Save then writes the store to disk.
 * RevertAlgo and ConcatProperty chain both directions to build or rewrite default settings, so
 * they change the shared live state along the way. PrintProperty separately turns a given INI into
 * grouped items for a settings editor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Utils;
using Utils.Controls;
using Utils.Localization;
using PrintConductor.Common;
using PrintConductor.Consumers;
using TaskProcessor.Communicator;

namespace PrintConductor
{
    namespace Visitors
    {
        /// <summary>
        /// Settings store tied to the current application object. Most members dereference
        /// testsContainer without a null check, so instances need Application.Current to be a
        /// RequestModelVisitor.
        /// </summary>
        public class TagContainer : Utils.AppSettings
        {
            /// <summary>
            /// Working state for one PrintProperty call. Items for the group being built collect in
            /// stateBase, and SortVal closes that group into m_RecordBase. The instance is also the
            /// target of the page-range checkbox handler and of the print job name callback, so
            /// those delegates keep it alive after the call returns.
            /// </summary>
            private sealed class PrototypeContainerDic
            {
                // Fields
                public PageRangeListItem m_ContextBase;
                /// <summary>
                /// Items of the group currently being filled. SortVal replaces it with a fresh list
                /// each time it closes a group.
                /// </summary>
                public PropertyItemList stateBase;
                /// <summary>
                /// Stored single print job name. It is set before the picker callback can run, so
                /// PostVal shows the saved value and not the default.
                /// </summary>
                public string m_RoleBase;
                /// <summary>
                /// Flat list of the items from every closed group, in the order the groups were
                /// closed; PrintProperty returns it.
                /// </summary>
                public PropertyItemList m_RecordBase;

                // Methods
                public PrototypeContainerDic()
                {
                }

                /// <summary>
                /// Handler for the advanced page range checkbox. A checked box selects NoSubsets
                /// validation and an unchecked box selects Simple, the same mapping PrintProperty
                /// uses for the starting rule.
                /// </summary>
                internal void CancelVal(bool cond)
                {
                    this.m_ContextBase.ValidationRule = ((!cond) ? PageRangeComboBox.ValidationRuleType.Simple : PageRangeComboBox.ValidationRuleType.NoSubsets);
                    // Passing null follows the property-changed convention for "all properties
                    // changed", so bindings re-read the whole item and not just the rule.
                    this.m_ContextBase.OnPropertyChanged(null);
                    return;
                }

                /// <summary>
                /// Callback for Set_SinglePrintJob_PIL. It appends a macro picker for
                /// Print/PrintJobName to whatever stateBase holds at the moment of the call. The
                /// picker shows m_RoleBase, uses ForgotProperty as its default and offers the
                /// single-print-job macro list.
                /// </summary>
                internal Utils.Controls.ItemBase PostVal(string group)
                {
                    return this.stateBase.AddMacrosPicker(group, "Print", "PrintJobName", T._("Single print job name"), this.m_RoleBase, TagContainer.ForgotProperty(), MacrosWrapper.Get_SinglePrintJobNameTemplate_MacroList());
                }

                /// <summary>
                /// Closes the current group. Under a non-null parent node it creates a child named
                /// groupName that holds the group's items; it then appends those items to
                /// m_RecordBase and starts a new stateBase. With a null parent no node is made, but
                /// the items are still recorded, and the null return makes every descendant null
                /// too. Called with an empty stateBase, it yields a bare parent node; this is how
                /// Document, Printer and Application are made.
                /// </summary>
                internal PrEdNode SortVal(string groupName, PrEdNode node)
                {
                    PrEdNode groupNode;
                    groupNode = (node != null) ? node.Add(groupName, this.stateBase) : null;
                    this.m_RecordBase.AddRange(this.stateBase);
                    // The list is replaced rather than cleared, so the list object handed to
                    // node.Add is not emptied afterwards.
                    this.stateBase = new PropertyItemList();
                    return groupNode;
                }
            }

            // Fields
            private RequestModelVisitor testsContainer;

            // Methods
            public TagContainer(bool forcedef) : base()
            {
                // Taken from Application.Current. The instance members that read testsContainer
                // require the application to be a RequestModelVisitor.
                this.testsContainer = Application.Current as RequestModelVisitor;
                // forcedef true puts the file under the machine-wide application data folder;
                // false puts it under the per-user roaming one. RevertAlgo passes
                // templateComparator.DestroyAuthentication() here.
                this.Fid = forcedef ? Environment.SpecialFolder.CommonApplicationData : Environment.SpecialFolder.ApplicationData;
                // Subfolder and file name share one value, and both are assigned before Setup is
                // called.
                this.SubFolderName = this.FileName = "Print Conductor";
                this.Setup();
                return;
            }

            /// <summary>
            /// Replaces the store with INI text and applies it. The LoadFromString result is also
            /// the flag that tells FlushAlgo whether to fall back to defaults. So a false return
            /// means defaults were pushed into the live settings.
            /// </summary>
            public bool Load(string from)
            {
                // Cleared first, so no entries from the previous contents are mixed with the new
                // text.
                base.Clear();
                bool sectionOrKeyFound;
                sectionOrKeyFound = base.LoadFromString(from);
                this.FlushAlgo(sectionOrKeyFound);
                return (bool)sectionOrKeyFound;
            }

            /// <summary>
            /// Loads the file at FilePath and applies it. If loading fails and the base has
            /// recorded loadErrorDetails, a warning tells the user that defaults were applied, and
            /// FlushAlgo(false) then applies them. A failure with empty details applies defaults
            /// without any message.
            /// </summary>
            public override bool Load()
            {
                base.Clear();
                bool sectionOrKeyFound;
                if (!(sectionOrKeyFound = base.LoadFromFile(base.FilePath)) && !this.loadErrorDetails.IsNullOrEmpty())
                {
                    // The message shows the details first, then a blank line, then the notice. The
                    // notice is formatted with the path and the program name before T._ receives
                    // it, so the text T._ receives contains the path.
                    Win32.MsgBox(this.loadErrorDetails + "\n\n" + T._(string.Format("The settings file \"{0}\" of {1} was corrupted. The default settings have now been automatically applied.", base.FilePath, "Print Conductor"), ""), T._("Alert", ""), 0x30);
                }
                this.FlushAlgo(sectionOrKeyFound);
                return (bool)sectionOrKeyFound;
            }

            /// <summary>
            /// Reloads the file into the store and returns the load result, without applying
            /// anything to the live settings. After a failed load the store is left as Clear left
            /// it.
            /// </summary>
            public bool CountAlgo()
            {
                base.Clear();
                return (bool)base.LoadFromFile(base.FilePath);
            }

            /// <summary>
            /// Copies settings from the store into the live fields, section by section, using each
            /// key's default when the key is absent. isitem says whether loading succeeded. When it
            /// is false, the method also resets the print job name, seeds the default skip masks,
            /// forces the default column layout and drops the Revert snapshot, so a failed load
            /// leaves a default state. Read order matters where a later key overrides an earlier
            /// result, as with the column layout.
            /// </summary>
            internal void FlushAlgo(bool isitem)
            {
                // Unlike the other section readers, the General reader also receives isitem.
                this.testsContainer.m_RoleComparator._InstanceComparator.LoadCommunicatorSetting(this, "General", isitem);
                this.testsContainer.m_RoleComparator._InstanceComparator.LoadConvertSetting(this, "Convert");
                this.testsContainer.m_RoleComparator._InstanceComparator.LoadPrintSetting(this, "Print");
                if (!isitem)
                {
                    // Runs after LoadPrintSetting so that it overrides whatever that call put into
                    // printJobName on ps.
                    this.testsContainer.m_RoleComparator._InstanceComparator.ps.printJobName = ForgotProperty();
                }
                this.testsContainer.m_RoleComparator._StatusComparator.Get(this, "PrinterLoadBalancing", "");
                // The load-balancing printers read just above are repackaged, one (Item1, Item2)
                // pair each, into the tuple list that _InterceptorComparator.Assign takes, with
                // null as its first argument.
                this.testsContainer.m_RoleComparator._InterceptorComparator.Assign(null, (from x in this.testsContainer.m_RoleComparator._StatusComparator.Printers
                                                                                         select new Tuple<string, object>(x.Item1, x.Item2)).ToList<Tuple<string, object>>());
                // The Get calls take section, key, default and an index that picks one of several
                // values stored under the same key. ViewLogWindow, the settings dialog Window key
                // and the two initial-folder keys use indexes 0 and 1.
                this.testsContainer.m_RoleComparator._ExporterComparator = base.GetBool("FileList", "WriteRelativeFilePath", false, 0);
                this.testsContainer.m_RoleComparator.parserComparator = base.GetInt("FileList", "CodePage", -1, 0);
                this.testsContainer.m_RoleComparator._InstanceComparator.LoadFileInfoSetting(this, "FileInfo", this.testsContainer.m_RoleComparator._InstanceComparator.fileInfo);
                this.testsContainer.contextComparator.LoadSetting(this, "Log");
                this.testsContainer.m_RoleComparator.descriptorComparator = base.GetBool("Interface", "AllowOnly1CopyOfAppAtATime", true, 0);
                this.testsContainer.m_RoleComparator.iteratorComparator = base.GetBool("Interface", "AllowAdvancedPageRangeSyntax", false, 0);
                this.testsContainer.m_RoleComparator.invocationComparator = base.GetBool("Interface", "CheckForUpdates", true, 0);
                this.testsContainer.m_RoleComparator._ServiceComparator = base.GetBool("Interface", "ShowPrintEstimationDialog", false, 0);
                this.testsContainer.m_RoleComparator._MerchantComparator = base.GetBool("Interface", "ShowColorAndBWColumns", false, 0);
                this.testsContainer.m_RoleComparator._DatabaseComparator = base.GetBool("Interface", "PagesNumber_ExactButSlowly", false, 0);
                this.testsContainer.m_RoleComparator.m_ClientComparator = base.GetBool("Interface", "PagesNumber_ConsiderEmbeddedFiles", false, 0);
                this.testsContainer.m_RoleComparator.indexerComparator = base.GetBool("Interface", "IncludeServicePagesToEstimationReport", true, 0);
                this.testsContainer.m_RoleComparator.m_AccountComparator = base.GetBool("Interface", "ShowPageSizeSummary", false, 0);
                // Stored as an int and cast straight to the enum. C# accepts any int here, so a
                // number matching no named member is kept as is.
                this.testsContainer.m_RoleComparator.algoModel = (HelperComparator.PsFieldStatusEnum)base.GetInt("Interface", "ReportType", 0, 0);
                this.testsContainer.m_RoleComparator._MockComparator = base.GetBool("Interface", "AutoCreateDetailedReportFile", false, 0);
                this.testsContainer.m_RoleComparator._QueueComparator = base.GetString("Interface", "DetailedReportFolder", "", 0);
                this.testsContainer.m_RoleComparator.composerComparator = base.GetBool("Interface", "ShowPrintedInfoDialog", true, 0);
                this.testsContainer.m_RoleComparator.m_ReponseComparator = base.GetBool("Interface", "ShowPauseDialog", false, 0);
                this.testsContainer.m_RoleComparator.m_ClassComparator = base.GetBool("Interface", "RemovePrintedItemsFromTheList", true, 0);
                this.testsContainer.m_RoleComparator.mapperComparator = base.GetBool("Interface", "RestoreLastSession", false, 0);
                this.testsContainer.m_RoleComparator.attributeComparator = base.GetBool("Interface", "ShowRestoreLastSessionDialog", true, 0);
                this.testsContainer.m_RoleComparator.codeComparator.UniqueContent = base.GetBool("Interface", "IsUniqueContent", true, 0);
                // Language is stored on the application object itself, not on m_RoleComparator.
                this.testsContainer.regComparator = base.GetString("Interface", "Language", "en", 0);
                // The default keeps its %USERPROFILE% and %APPNAME% placeholders unexpanded at
                // this point.
                this.testsContainer.m_RoleComparator._FactoryComparator = base.GetString("Interface", "DownloadsFolder", "%USERPROFILE%\\Downloads\\%APPNAME%", 0);
                this.testsContainer.m_RoleComparator.m_ManagerComparator = base.GetString("Interface", "UserName", null, 0);
                this.testsContainer.m_RoleComparator.methodComparator = base.GetString("Interface", "Password", null, 0);
                this.testsContainer.m_RoleComparator._ProxyComparator = base.GetStringList("Interface", "LoadFoldersAtStart", null);
                this.testsContainer.m_RoleComparator.issuerModel = (HelperComparator.AdapterModelVisitor)base.GetInt("Interface", "StartButtonBehavior", 0, 0);
                this.testsContainer.m_RoleComparator.exceptionModel = (HelperComparator.JSError)base.GetInt("Interface", "OpenMainWindowMode", 0, 0);
                this.testsContainer.m_RoleComparator.rulesComparator = base.GetBool("Interface", "SetOutlookDnDFilenameAsSubject", true, 0);
                this.testsContainer.m_RoleComparator._ValueComparator = base.GetBool("Interface", "CollectUsageMetrics", true, 0);
                this.testsContainer.m_RoleComparator.stubComparator.Get(this, "Interface", null);
                // The default -1 matches the "None" entry that PrintProperty offers for this key.
                this.testsContainer.m_RoleComparator.m_PrototypeComparator = (HelperComparator.SpecialAttr)base.GetInt("Interface", "AdditionalPane", -1, 0);
                List<string> skipFilesMaskL;
                skipFilesMaskL = base.GetStringList("Interface", "SkipFilesMask", null);
                // A stored non-empty list replaces the live list object. An absent or empty list
                // clears the live list, and only after a failed load is it refilled with defaults.
                // A file that loaded successfully with an empty list therefore leaves no masks.
                if (!skipFilesMaskL.IsNullOrEmpty())
                {
                    this.testsContainer.m_RoleComparator._ReaderComparator = skipFilesMaskL;
                }
                else
                {
                    this.testsContainer.m_RoleComparator._ReaderComparator.Clear();
                    // The newline-separated default is split into three masks, and each mask is
                    // added through EnableProperty. PrintProperty offers the same string as the
                    // editor default.
                    if (!isitem)
                    {
                        "~$*.*\n*.db\ndesktop.ini".Split(new char[] { '\n' }).ToList<string>().ForEach(new Action<string>(this.EnableProperty));
                    }
                }
                this.testsContainer.m_RoleComparator._VisitorComparator = base.GetBool("Interface", "WaitUntilPrinterQueueIsEmpty", false, 0);
                this.testsContainer.m_RoleComparator.ruleComparator = base.GetInt("Interface", "WaitBeforePrintingEachDocument", 0, 0);
                this.testsContainer.m_RoleComparator._BroadcasterComparator = base.GetString("Interface", "AddDocumentsDialogInitialFolder", null, 0);
                // Same key as the string above but index 1, so this key holds a folder and a flag
                // side by side; the next pair follows the same pattern.
                this.testsContainer.m_RoleComparator._AnnotationComparator = base.GetBool("Interface", "AddDocumentsDialogInitialFolder", true, 1);
                this.testsContainer.m_RoleComparator.candidateComparator = base.GetString("Interface", "AddFolderDialogInitialFolder", null, 0);
                this.testsContainer.m_RoleComparator._InfoComparator = base.GetBool("Interface", "AddFolderDialogInitialFolder", true, 1);
                this.testsContainer.m_RoleComparator._WrapperComparator = base.GetString("Interface", "LoadFileList_Folder", "", 0);
                this.testsContainer.m_RoleComparator._ProductComparator = base.GetString("Interface", "SaveFileList_Folder", "", 0);
                this.testsContainer.m_RoleComparator._TaskComparator = base.GetInt("Interface", "FileListTypeIndex", 1, 0);
                // The recent-files list is rebuilt from scratch. Entries under the MRSF_ prefix
                // are read, and only paths that still exist are kept, so a deleted file drops out
                // on load and TestProperty never writes it back.
                this.testsContainer.m_RoleComparator.m_BaseModel.Clear();
                List<string> stringEntriesList;
                stringEntriesList = base.GetStringEntriesList("Interface", "MRSF_", 0);
                if (stringEntriesList != null)
                {
                    foreach (string current in stringEntriesList)
                    {
                        if (current.FileExists())
                        {
                            this.testsContainer.m_RoleComparator.m_BaseModel.Add(current);
                        }
                    }
                }
                // The column layout is resolved in this order. First, the stored
                // ColumnConfiguration is read, with _SerializerComparator as the fallback. After a
                // failed load, _SerializerComparator is used outright. Last, when
                // LoadCustomColumnConfiguration is on and the custom layout is non-empty, the
                // custom layout wins. Example: a valid file with the flag true but an empty custom
                // layout keeps the stored ColumnConfiguration.
                this.testsContainer.m_RoleComparator.filterComparator = PrintConductor.Common.FileListColumn.AddThread(this, "Interface", "ColumnConfiguration", this.testsContainer.m_RoleComparator._SerializerComparator);
                if (!isitem)
                {
                    this.testsContainer.m_RoleComparator.filterComparator = this.testsContainer.m_RoleComparator._SerializerComparator;
                }
                this.testsContainer.m_RoleComparator.decoratorComparator = base.GetBool("Interface", "LoadCustomColumnConfiguration", false, 0);
                // Read whatever the flag says, so that TestProperty can write the custom layout
                // back even while it is not in use.
                this.testsContainer.m_RoleComparator.m_ProducerComparator = PrintConductor.Common.FileListColumn.AddThread(this, "Interface", "CustomColumnConfiguration", null);
                if (this.testsContainer.m_RoleComparator.decoratorComparator && !this.testsContainer.m_RoleComparator.m_ProducerComparator.IsNullOrEmpty<PrintConductor.Common.FileListColumn>())
                {
                    this.testsContainer.m_RoleComparator.filterComparator = this.testsContainer.m_RoleComparator.m_ProducerComparator;
                }
                this.testsContainer.m_RoleComparator.m_IdentifierComparator = base.GetBool("Interface", "CheckPrinterModelWhenChanging", false, 0);
                this.testsContainer.m_RoleComparator._DefinitionComparator = base.GetBool("Interface", "Fd_CaseSensitive", false, 0);
                this.testsContainer.m_RoleComparator._CustomerComparator = base.GetBool("Interface", "Fd_UseWildcards", true, 0);
                this.testsContainer.m_RoleComparator.publisherComparator = base.GetStringList("Interface", "Fd_FindHistory", null);
                this.testsContainer.m_RoleComparator.paramsComparator = base.GetIntList("Interface", "SeparateSettingsFields");
                // Log window width and height share one key: index 0 defaults to 700 and index 1
                // to 500, and both are converted from decimal to double.
                this.testsContainer.m_RoleComparator._WriterComparator = (double)base.GetFloat("Interface", "ViewLogWindow", 700m, 0);
                this.testsContainer.m_RoleComparator.tagComparator = (double)base.GetFloat("Interface", "ViewLogWindow", 500m, 1);
                this.testsContainer.m_RoleComparator.m_ComparatorModel = base.GetInt("Interface", "GlobalCounterOk", 0, 0);
                this.testsContainer.m_RoleComparator.m_ModelModel = base.GetString("Interface", "CustomFileTypesFilter", "*.*", 0);
                // GetDateTime returns a nullable value, and a null result becomes
                // DateTime.MinValue.
                this.testsContainer.m_RoleComparator._ImporterComparator = base.GetDateTime("Interface", "CheckNewVerDate", DateTime.MinValue, 0) ?? DateTime.MinValue;
                this.testsContainer.m_RoleComparator.m_WatcherModel = base.GetInt("Interface", "AdviceIdx", 0, 0);
                string str;
                // The settings dialog's size, tab index and containerModel values live in their
                // own section; both Window values default to 630.
                str = "Interface.SettingsDialog";
                this.testsContainer.m_RoleComparator._TestsComparator = (double)base.GetFloat(str, "Window", 630m, 0);
                this.testsContainer.m_RoleComparator.procComparator = (double)base.GetFloat(str, "Window", 630m, 1);
                this.testsContainer.m_RoleComparator.threadModel = base.GetInt(str, "TabIndex", 0, 0);
                this.testsContainer.m_RoleComparator.containerModel.Get(this, str);
                this.testsContainer.m_RoleComparator._InstanceComparator.LoadAdditionalSettings(this);
                // A snapshot is kept only when the load succeeded and the store has a Revert
                // section. In that case the holder is replaced by its Cleared() result and the
                // Revert section is added to it; otherwise the snapshot is set to null.
                // TestProperty writes a non-null snapshot back, so the section survives a save.
                if (isitem && base.SectionExists("Revert"))
                {
                    (this.testsContainer.m_RoleComparator.m_ConsumerComparator = this.testsContainer.m_RoleComparator.m_ConsumerComparator.Cleared()).Add(this, "Revert", true);
                    return;
                }
                this.testsContainer.m_RoleComparator.m_ConsumerComparator = null;
            }

            /// <summary>
            /// Returns a new TagContainer holding default settings that keep the current printer,
            /// its devmode and some install-time values; this instance ends up holding what it held
            /// before. FlushAlgo and TestProperty work through the shared live fields, so the
            /// method first saves the live state as text, then passes the defaults through the live
            /// fields, then reloads the text and reapplies it. Changing this order would leave
            /// defaults in the running program.
            /// </summary>
            public TagContainer RevertAlgo()
            {
                // Brings the store up to date with the live settings, so the text taken next
                // reflects them.
                this.TestProperty();
                string dis;
                // This text is what LoadFromString reads back at the end to restore the store and
                // the live fields.
                dis = this.ToString();
                TagContainer defsetts;
                defsetts = new TagContainer((Application.Current as RequestModelVisitor).templateComparator.DestroyAuthentication());
                // Printer name and, when present, the raw devmode blob are taken from ps, so the
                // defaults keep the current printer.
                defsetts.SetString("Print", "PrinterName", this.testsContainer.m_RoleComparator._InstanceComparator.ps.PrinterName);
                if (this.testsContainer.m_RoleComparator._InstanceComparator.ps.Devmode != null)
                {
                    defsetts.SetBlob("Print", "PrinterRawDevmode", this.testsContainer.m_RoleComparator._InstanceComparator.ps.Devmode);
                }
                // Each call names templateComparator.loadedIni, two sections and a key, giving the
                // defaults the install-time update, language and metrics choices.
                defsetts.CopyEntryFrom(this.testsContainer.templateComparator.loadedIni, "Install", "Interface", "CheckForUpdates");
                defsetts.CopyEntryFrom(this.testsContainer.templateComparator.loadedIni, "Install", "Interface", "Language");
                defsetts.CopyEntryFrom(this.testsContainer.templateComparator.loadedIni, "Install", "Interface", "CollectUsageMetrics");
                // The helper order and the extraction mask are entered before FlushAlgo runs, so
                // it finds them in the Convert and General sections.
                defsetts.SetStringList("Convert", "SetHelper_Pdf_Pdf", new ReadOnlyArray<string>(new string[] { Utils.HelperId.GhostscriptHelperId.ToString(), Utils.HelperId.PDFtoPrinterHelperIdx86.ToString(), Utils.HelperId.PDFtoPrinterHelperIdx64.ToString() }));
                defsetts.SetStringList("General", "ExtractExcludeMask", new ProxyModel<string>("*.xml"));
                // false selects defaults, so the live fields now hold default values plus the
                // entries set above.
                defsetts.FlushAlgo(false);
                // Serializes those live fields into defsetts, completing the default INI that is
                // returned.
                defsetts.TestProperty();
                base.Clear();
                bool sectionOrKeyFound;
                // Restores this store from the saved text; FlushAlgo is given the reload result
                // and puts the live fields back.
                sectionOrKeyFound = base.LoadFromString(dis);
                this.FlushAlgo(sectionOrKeyFound);
                return defsetts;
            }

            /// <summary>
            /// Loads the settings file and applies only part of it: the General section into the
            /// ErrorComparator passed in, plus the single-instance flag, the main window opening
            /// mode and the column layout. Unlike Load, it does not clear the store first and shows
            /// no message on failure.
            /// </summary>
            public void ValidateProperty(PrintConductor.Common.ErrorComparator res)
            {
                // The file is loaded while the arguments are evaluated, so the General reader sees
                // the fresh contents together with the success flag.
                res.LoadCommunicatorSetting(this, "General", base.LoadFromFile(base.FilePath));
                this.testsContainer.m_RoleComparator.descriptorComparator = base.GetBool("Interface", "AllowOnly1CopyOfAppAtATime", true, 0);
                this.testsContainer.m_RoleComparator.exceptionModel = (HelperComparator.JSError)base.GetInt("Interface", "OpenMainWindowMode", 0, 0);
                this.testsContainer.m_RoleComparator.decoratorComparator = base.GetBool("Interface", "LoadCustomColumnConfiguration", false, 0);
                // With the custom flag on, a non-null custom layout wins even if it is empty;
                // otherwise the stored layout is used. With the flag off, the custom layout is not
                // read and m_ProducerComparator keeps its previous value.
                if (this.testsContainer.m_RoleComparator.decoratorComparator)
                {
                    this.testsContainer.m_RoleComparator.m_ProducerComparator = PrintConductor.Common.FileListColumn.AddThread(this, "Interface", "CustomColumnConfiguration", null);
                    this.testsContainer.m_RoleComparator.filterComparator = this.testsContainer.m_RoleComparator.m_ProducerComparator != null ? this.testsContainer.m_RoleComparator.m_ProducerComparator : PrintConductor.Common.FileListColumn.AddThread(this, "Interface", "ColumnConfiguration", this.testsContainer.m_RoleComparator._SerializerComparator);
                }
                else
                {
                    this.testsContainer.m_RoleComparator.filterComparator = PrintConductor.Common.FileListColumn.AddThread(this, "Interface", "ColumnConfiguration", this.testsContainer.m_RoleComparator._SerializerComparator);
                }
                return;
            }

            /// <summary>
            /// Rebuilds the whole store from the live settings. It first keeps what the live fields
            /// do not hold: the EditOper_ and PostPrint_ copies, the History list and the DbgWindow
            /// size. It then clears the store, writes each section and re-adds the kept parts.
            /// Nothing goes to disk here; Save and ConcatProperty write the file afterwards.
            /// </summary>
            internal void TestProperty()
            {
                Utils.IniFile item;
                // These copies, taken with the EditOper_ and PostPrint_ prefixes, outlive Clear
                // and are added back at the end.
                item = base.Clone("EditOper_");
                Utils.IniFile item2;
                item2 = base.Clone("PostPrint_");
                List<string> hist;
                // Previous History and DbgWindow values, with 500 and 350 as fallbacks, are
                // written back when no live window data is available.
                hist = base.GetStringList("Interface", "History", null);
                int num;
                num = base.GetInt("Interface", "DbgWindow", 500, 0);
                int num2;
                num2 = base.GetInt("Interface", "DbgWindow", 350, 1);
                // From here on the store holds only what is written below.
                base.Clear();
                this.testsContainer.m_RoleComparator._InstanceComparator.SaveCommunicatorSetting(this, "General");
                this.testsContainer.m_RoleComparator._InstanceComparator.SaveConvertSetting(this, "Convert");
                this.testsContainer.m_RoleComparator._InstanceComparator.SavePrintSetting(this, "Print");
                this.testsContainer.m_RoleComparator._StatusComparator.Set(this, "PrinterLoadBalancing", "");
                base.SetBool("FileList", "WriteRelativeFilePath", this.testsContainer.m_RoleComparator._ExporterComparator);
                base.SetInt("FileList", "CodePage", this.testsContainer.m_RoleComparator.parserComparator);
                this.testsContainer.m_RoleComparator._InstanceComparator.SaveFileInfoSetting(this, "FileInfo");
                this.testsContainer.contextComparator.SaveSetting(this, "Log");
                base.SetBool("Interface", "AllowOnly1CopyOfAppAtATime", this.testsContainer.m_RoleComparator.descriptorComparator);
                base.SetBool("Interface", "AllowAdvancedPageRangeSyntax", this.testsContainer.m_RoleComparator.iteratorComparator);
                base.SetBool("Interface", "CheckForUpdates", this.testsContainer.m_RoleComparator.invocationComparator);
                base.SetBool("Interface", "ShowPrintEstimationDialog", this.testsContainer.m_RoleComparator._ServiceComparator);
                base.SetBool("Interface", "ShowColorAndBWColumns", this.testsContainer.m_RoleComparator._MerchantComparator);
                base.SetBool("Interface", "PagesNumber_ExactButSlowly", this.testsContainer.m_RoleComparator._DatabaseComparator);
                base.SetBool("Interface", "PagesNumber_ConsiderEmbeddedFiles", this.testsContainer.m_RoleComparator.m_ClientComparator);
                base.SetBool("Interface", "IncludeServicePagesToEstimationReport", this.testsContainer.m_RoleComparator.indexerComparator);
                base.SetBool("Interface", "ShowPageSizeSummary", this.testsContainer.m_RoleComparator.m_AccountComparator);
                base.SetInt("Interface", "ReportType", (int)this.testsContainer.m_RoleComparator.algoModel);
                base.SetBool("Interface", "AutoCreateDetailedReportFile", this.testsContainer.m_RoleComparator._MockComparator);
                base.SetString("Interface", "DetailedReportFolder", this.testsContainer.m_RoleComparator._QueueComparator);
                base.SetBool("Interface", "ShowPrintedInfoDialog", this.testsContainer.m_RoleComparator.composerComparator);
                base.SetBool("Interface", "ShowPauseDialog", this.testsContainer.m_RoleComparator.m_ReponseComparator);
                base.SetBool("Interface", "RemovePrintedItemsFromTheList", this.testsContainer.m_RoleComparator.m_ClassComparator);
                base.SetBool("Interface", "RestoreLastSession", this.testsContainer.m_RoleComparator.mapperComparator);
                base.SetBool("Interface", "ShowRestoreLastSessionDialog", this.testsContainer.m_RoleComparator.attributeComparator);
                base.SetBool("Interface", "IsUniqueContent", this.testsContainer.m_RoleComparator.codeComparator.UniqueContent);
                // Written even when the list is empty, so an emptied list reloads as empty;
                // FlushAlgo seeds defaults only after a failed load.
                base.SetStringList("Interface", "SkipFilesMask", this.testsContainer.m_RoleComparator._ReaderComparator);
                base.SetString("Interface", "Language", this.testsContainer.regComparator);
                base.SetString("Interface", "DownloadsFolder", this.testsContainer.m_RoleComparator._FactoryComparator);
                base.SetString("Interface", "UserName", this.testsContainer.m_RoleComparator.m_ManagerComparator);
                base.SetString("Interface", "Password", this.testsContainer.m_RoleComparator.methodComparator);
                base.SetStringList("Interface", "LoadFoldersAtStart", this.testsContainer.m_RoleComparator._ProxyComparator);
                base.SetInt("Interface", "StartButtonBehavior", (int)this.testsContainer.m_RoleComparator.issuerModel);
                base.SetInt("Interface", "OpenMainWindowMode", (int)this.testsContainer.m_RoleComparator.exceptionModel);
                base.SetBool("Interface", "SetOutlookDnDFilenameAsSubject", this.testsContainer.m_RoleComparator.rulesComparator);
                base.SetBool("Interface", "CollectUsageMetrics", this.testsContainer.m_RoleComparator._ValueComparator);
                this.testsContainer.m_RoleComparator.stubComparator.Set(this, "Interface", null);
                base.SetInt("Interface", "AdditionalPane", (int)this.testsContainer.m_RoleComparator.m_PrototypeComparator);
                base.SetBool("Interface", "WaitUntilPrinterQueueIsEmpty", this.testsContainer.m_RoleComparator._VisitorComparator);
                base.SetInt("Interface", "WaitBeforePrintingEachDocument", this.testsContainer.m_RoleComparator.ruleComparator);
                base.SetString("Interface", "AddDocumentsDialogInitialFolder", this.testsContainer.m_RoleComparator._BroadcasterComparator);
                base.SetBool("Interface", "AddDocumentsDialogInitialFolder", this.testsContainer.m_RoleComparator._AnnotationComparator, 1);
                base.SetString("Interface", "AddFolderDialogInitialFolder", this.testsContainer.m_RoleComparator.candidateComparator);
                base.SetBool("Interface", "AddFolderDialogInitialFolder", this.testsContainer.m_RoleComparator._InfoComparator, 1);
                base.SetString("Interface", "LoadFileList_Folder", this.testsContainer.m_RoleComparator._WrapperComparator);
                base.SetString("Interface", "SaveFileList_Folder", this.testsContainer.m_RoleComparator._ProductComparator);
                base.SetInt("Interface", "FileListTypeIndex", this.testsContainer.m_RoleComparator._TaskComparator);
                // Recent files are written as entries under the MRSF_ prefix, the form
                // GetStringEntriesList reads back.
                base.SetStringEntriesList(this.testsContainer.m_RoleComparator.m_BaseModel, "Interface", "MRSF_");
                base.SetBool("Interface", "LoadCustomColumnConfiguration", this.testsContainer.m_RoleComparator.decoratorComparator);
                // The custom layout is saved only when present, while the active layout is saved
                // unconditionally as ColumnConfiguration. So a custom layout in use also becomes
                // the stored ColumnConfiguration.
                if (this.testsContainer.m_RoleComparator.m_ProducerComparator != null)
                {
                    PrintConductor.Common.FileListColumn.PrepareThread(this, "Interface", "CustomColumnConfiguration", this.testsContainer.m_RoleComparator.m_ProducerComparator);
                }
                PrintConductor.Common.FileListColumn.PrepareThread(this, "Interface", "ColumnConfiguration", this.testsContainer.m_RoleComparator.filterComparator);
                base.SetBool("Interface", "CheckPrinterModelWhenChanging", this.testsContainer.m_RoleComparator.m_IdentifierComparator);
                base.SetBool("Interface", "Fd_CaseSensitive", this.testsContainer.m_RoleComparator._DefinitionComparator);
                base.SetBool("Interface", "Fd_UseWildcards", this.testsContainer.m_RoleComparator._CustomerComparator);
                base.SetStringList("Interface", "Fd_FindHistory", this.testsContainer.m_RoleComparator.publisherComparator);
                base.SetIntList("Interface", "SeparateSettingsFields", this.testsContainer.m_RoleComparator.paramsComparator);
                // Both values go under one key, and FlushAlgo reads them back as indexes 0 and 1.
                base.SetFloats("Interface", "ViewLogWindow", new decimal[] { (decimal)this.testsContainer.m_RoleComparator._WriterComparator, (decimal)this.testsContainer.m_RoleComparator.tagComparator });
                // Window data is read only on the dispatcher thread, because WPF objects may only
                // be accessed from the thread that owns them. Off that thread, or when MainWindow
                // is not a TaskMessage, History, DbgWindow and MainWindow are not written.
                if (Application.Current.Dispatcher.CheckAccess())
                {
                    PrintConductor.Messages.TaskMessage mainwnd;
                    if ((mainwnd = (this.testsContainer.MainWindow as PrintConductor.Messages.TaskMessage)) != null)
                    {
                        // When _Singleton is present, History comes from the items of its cmd
                        // control, one indexed value each. DbgWindow comes from the current _List
                        // size, rounded to the nearest integer: a width of 412.6 becomes 413.1 and
                        // then truncates to 413. Otherwise the values captured before Clear are
                        // put back.
                        if (mainwnd._Singleton != null)
                        {
                            int i;
                            i = 0;
                            foreach (string current in mainwnd._Singleton.cmd.Items)
                            {
                                base.SetString("Interface", "History", current, i++);
                            }
                            base.SetInt("Interface", "DbgWindow", (int)((double)mainwnd._List.Width + 0.5));
                            base.SetInt("Interface", "DbgWindow", (int)((double)mainwnd._List.Height + 0.5), 1);
                        }
                        else
                        {
                            if (!hist.IsNullOrEmpty<string>())
                            {
                                base.SetStringList("Interface", "History", hist);
                            }
                            base.SetInt("Interface", "DbgWindow", num);
                            base.SetInt("Interface", "DbgWindow", num2, 1);
                        }
                        // Main window position and size are saved in the order Left, Top, Width,
                        // Height.
                        base.SetFloats("Interface", "MainWindow", new decimal[]
                        {
                            (decimal)mainwnd.Left,
                            (decimal)mainwnd.Top,
                            (decimal)mainwnd.Width,
                            (decimal)mainwnd.Height
                       });
                    }
                }
                base.SetInt("Interface", "GlobalCounterOk", this.testsContainer.m_RoleComparator.m_ComparatorModel);
                base.SetString("Interface", "CustomFileTypesFilter", this.testsContainer.m_RoleComparator.m_ModelModel);
                // Wrapped as a nullable to fit SetDateTime; a DateTime.MinValue left by FlushAlgo
                // is written as it is.
                base.SetDateTime("Interface", "CheckNewVerDate", new DateTime?(this.testsContainer.m_RoleComparator._ImporterComparator));
                base.SetInt("Interface", "AdviceIdx", this.testsContainer.m_RoleComparator.m_WatcherModel);
                string str;
                str = "Interface.SettingsDialog";
                base.SetFloats(str, "Window", new decimal[]
                {
                    (decimal)this.testsContainer.m_RoleComparator._TestsComparator,
                    (decimal)this.testsContainer.m_RoleComparator.procComparator
               });
                base.SetInt(str, "TabIndex", this.testsContainer.m_RoleComparator.threadModel);
                this.testsContainer.m_RoleComparator.containerModel.Set(this, str);
                this.testsContainer.m_RoleComparator._InstanceComparator.SaveAdditionalSettings(this);
                // Writes back the Revert snapshot that FlushAlgo kept, if any.
                if (this.testsContainer.m_RoleComparator.m_ConsumerComparator != null)
                {
                    base.Add(this.testsContainer.m_RoleComparator.m_ConsumerComparator, true);
                }
                // Two fixed integers are written under PC/ProductVersion on every rewrite.
                base.SetInts("PC", "ProductVersion", new int[]
                {
                    11,
                    0
               });
                // The kept prefixed copies are added last, after all other sections.
                base.Add(item, true);
                base.Add(item2, true);
                return;
            }

            /// <summary>
            /// Refreshes the store from the live settings, then writes it to FilePath and returns
            /// the write result.
            /// </summary>
            public override bool Save()
            {
                this.TestProperty();
                return (bool)base.SaveToFile(base.FilePath);
            }

            /// <summary>
            /// Acts only when AddProperty reports the settings file missing or stale; in the stale
            /// case AddProperty has already deleted it. The method applies defaults to the live
            /// fields, serializes them, then overwrites selected keys with install-time values and
            /// fixed defaults, and saves. The overrides come after TestProperty, so they win over
            /// what the live fields produced. The running program is left holding the defaults.
            /// </summary>
            internal void ConcatProperty()
            {
                if (this.AddProperty())
                {
                    base.Clear();
                    this.FlushAlgo(false);
                    this.TestProperty();
                    base.CopyEntryFrom(this.testsContainer.templateComparator.loadedIni, "Install", "Interface", "CheckForUpdates");
                    base.CopyEntryFrom(this.testsContainer.templateComparator.loadedIni, "Install", "Interface", "Language");
                    base.CopyEntryFrom(this.testsContainer.templateComparator.loadedIni, "Install", "Interface", "CollectUsageMetrics");
                    base.CopyEntryFrom(this.testsContainer.templateComparator.loadedIni, "Install", "General", "UseCopyOfTheSourceFile");
                    // Each call names the install INI, two sections and a key; GlobalCounterOk is
                    // the only one whose first section is Interface rather than Install.
                    base.CopyEntryFrom(this.testsContainer.templateComparator.loadedIni, "Interface", "Interface", "GlobalCounterOk");
                    base.SetStringList("Convert", "SetHelper_Pdf_Pdf", new ReadOnlyArray<string>(new string[]
                    {
                    Utils.HelperId.GhostscriptHelperId.ToString(),
                    Utils.HelperId.PDFtoPrinterHelperIdx86.ToString(),
                    Utils.HelperId.PDFtoPrinterHelperIdx64.ToString()
               }));
                    base.SetStringList("General", "ExtractExcludeMask", new ProxyModel<string>("*.xml"));
                    base.SaveToFile(base.FilePath);
                }
                return;
            }

            /// <summary>
            /// Default single print job name. FlushAlgo uses it after a failed load, and PostVal
            /// uses it as the picker default.
            /// </summary>
            internal static string ForgotProperty()
            {
                return "Print Conductor's single print job";
            }

            /// <summary>
            /// Builds the settings editor's items from the given INI and groups them into a
            /// PrEdNode tree under control, returning all items as one flat list. Returns null when
            /// the application is not a RequestModelVisitor. overrideident2 adds an editable
            /// printer name as the first item of Printing settings. map is only passed on to the
            /// service pages builder.
            /// </summary>
            public static PropertyItemList PrintProperty(in Utils.IniFile from, Window map, PrEdNode control, bool overrideident2)
            {
                PrototypeContainerDic cond;
                cond = new PrototypeContainerDic();
                RequestModelVisitor tester;
                tester = Application.Current as RequestModelVisitor;
                if (tester == null)
                {
                    return null;
                }
                // Both lists exist before the first SortVal, which appends to m_RecordBase.
                cond.stateBase = new PropertyItemList();
                cond.m_RecordBase = new PropertyItemList();
                ItemBase flt;
                string fileinfosection;
                PrEdNode srcnode;
                fileinfosection = "File info";
                PrEdNode docNode;
                // Called with an empty group, so this only creates the Document parent node.
                docNode = cond.SortVal(T._("Document"), control);
                // Percent spinner from 0 to 100 in steps of 1, default 0. The items carry the
                // section label set above, while the node that receives them is named by the next
                // SortVal.
                flt = cond.stateBase.AddFloatUpDown(fileinfosection, "FileInfo", "ColorPage_PixelThreshold", T._("Min pixels quantity threshold"), from.GetFloat("FileInfo", "ColorPage_PixelThreshold"), new decimal?(0m), 0m, 100m, 1m, "{0}%");
                flt.HelpTooltip = T._("Set the minimal number of pixels per page as a tolerance threshold to determine whether a page is colored or black and white (grayscale)");
                flt = cond.stateBase.AddFloatUpDown(fileinfosection, "FileInfo", "ColorPage_ChannelThreshold", T._("Min channels difference threshold"), from.GetFloat("FileInfo", "ColorPage_ChannelThreshold"), new decimal?(0m), 0m, 100m, 1m, "{0}%");
                flt.HelpTooltip = T._("Set the minimal difference of R, G, and B channels' values as a tolerance threshold to determine whether a page is colored or black and white (grayscale)");
                // The node named by this label receives the two color threshold items gathered
                // above and becomes the parent of the loading subgroups.
                srcnode = cond.SortVal(fileinfosection = T._("File loading parameters"), docNode);
                // The format loading items are built with srcnode passed along. The
                // Convert/Grayscale item is then removed, and the remaining items are moved to
                // m_RecordBase by hand, without creating a node here.
                tester.m_RoleComparator._InstanceComparator.Set_FormatLoadingSettings_PIL(cond.stateBase, in from, true, srcnode);
                cond.stateBase.RemoveItem("Convert", "Grayscale");
                cond.m_RecordBase.AddRange(cond.stateBase);
                cond.stateBase = new PropertyItemList();
                // Each single-item subgroup is bracketed by Begin_SubGroup and End_SubGroup and
                // closed as its own child of srcnode.
                cond.stateBase.Begin_SubGroup("File loading settings", fileinfosection = T._("FLIST"));
                // Code page list whose default of -1 matches FlushAlgo's default for
                // FileList/CodePage; the code page tuples are repacked into the list box's tuple
                // type.
                flt = cond.stateBase.AddListBox(null, "FileList", "CodePage", T._("Code page"), from.GetInt("FileList", "CodePage", -1, 0), new int?(-1), (from x in Tp_DataStructExtender.GetCodepagesList()
                                                                                                                                                     select new Tuple<string, int>(x.Item1, x.Item2)).ToList<Tuple<string, int>>());
                flt.HelpTooltip = T._("Select character encoding for file list files, e.g., \"Unicode\" or \"ASCII\"");
                cond.stateBase.End_SubGroup();
                cond.SortVal(fileinfosection, srcnode);
                cond.stateBase.Begin_SubGroup("File loading settings", fileinfosection = "Outlook");
                flt = cond.stateBase.AddBool(null, "Interface", "SetOutlookDnDFilenameAsSubject", T._("Use mail subject as filename when file drag-and-drop from Outlook to the file list"), from.GetBool("Interface", "SetOutlookDnDFilenameAsSubject", true, 0), new bool?(true));
                flt.HelpTooltip = T._("By default, the program uses email subject as filename when Outlook emails are added via drag-and-drop. If this feature is disabled, commas and periods may be replaced with underscores, which doesn't look good (due to poor handling of filenames by some file systems)");
                cond.stateBase.End_SubGroup();
                cond.SortVal(fileinfosection, srcnode);
                fileinfosection = T._("Converting");
                tester.m_RoleComparator._InstanceComparator.Set_ConvertSection_PIL(cond.stateBase, in from, fileinfosection, new string[] { "Internal_Cnv_Eng" });
                EditableStringListItem flst;
                // If the convert builder's last item is an editable string list, its default text
                // becomes the same three-helper order that RevertAlgo and ConcatProperty write.
                // The form is SetHelper_Pdf_Pdf="A","B","C", with the three helper ids in place of
                // A, B and C.
                if ((flst = (cond.stateBase.Last<ItemBase>() as EditableStringListItem)) != null)
                {
                    flst.DefaultText = "SetHelper_Pdf_Pdf=\"" + Utils.HelperId.GhostscriptHelperId.ToString() + "\",\"" + Utils.HelperId.PDFtoPrinterHelperIdx86.ToString() + "\",\"" + Utils.HelperId.PDFtoPrinterHelperIdx64.ToString() + "\"";
                }
                cond.SortVal(fileinfosection, docNode);
                tester.m_RoleComparator._InstanceComparator.ps.Set_PrintAttachments_PIL(cond.stateBase, in from);
                cond.SortVal(T._("Attachments"), docNode);
                tester.m_RoleComparator._InstanceComparator.ps.Set_PrintingPostProcessing_PIL(cond.stateBase, in from);
                cond.SortVal(T._("Post processing"), docNode);
                string filelistsection;
                filelistsection = T._("List of Documents");
                // Set_PrintSection_PIL is called twice with different single-key arrays: here for
                // the list group, and again under Printing settings.
                tester.m_RoleComparator._InstanceComparator.ps.Set_PrintSection_PIL(cond.stateBase, in from, filelistsection, new string[] { "PrintListTimes" });
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "IsUniqueContent", T._("Unique content in file list"), from.GetBool("Interface", "IsUniqueContent", true, 0), new bool?(true));
                flt.HelpTooltip = T._("This prevents adding the same file to the List of Documents. Disable this setting if you want to add the same file more than once");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "RemovePrintedItemsFromTheList", T._("Remove printed items from the list"), from.GetBool("Interface", "RemovePrintedItemsFromTheList", true, 0), new bool?(true));
                flt.HelpTooltip = T._("After a batch printing session is complete, a dialog appears suggesting to clear the List of Documents. Disable this setting if you don't want this dialog to appear");
                cond.SortVal(filelistsection, docNode);
                PrEdNode printsection;
                // Another empty group, giving the Printer parent node.
                printsection = cond.SortVal(T._("Printer"), control);
                filelistsection = T._("Printing settings");
                if (overrideident2 == true)
                {
                    cond.stateBase.AddString(filelistsection, "Print", "PrinterName", T._("Printer name"), from.GetString("Print", "PrinterName", "", 0));
                }
                tester.m_RoleComparator._InstanceComparator.ps.Set_DocumentPrintingSettings_PIL(cond.stateBase, in from);
                tester.m_RoleComparator._InstanceComparator.ps.Set_PrintSection_PIL(cond.stateBase, in from, filelistsection, new string[] { "PrintEveryNPagesAsNewPrintJob" });
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "CheckPrinterModelWhenChanging", T._("Keep printer-specific settings when switching to another printer of the same model"), from.GetBool("Interface", "CheckPrinterModelWhenChanging", false, 0), new bool?(false));
                flt.HelpTooltip = T._("Use this feature to save modified printer-specific settings when switching between printers of the same model. When set to \"Yes\", it keeps paper source, paper size, and duplex mode settings intact (if modified) when another printing device of the same model is selected. Note: It may work slowly for network printers");
                bool advpgsyntax;
                advpgsyntax = from.GetBool("Interface", "AllowAdvancedPageRangeSyntax", false, 0);
                BoolItem chb;
                chb = cond.stateBase.AddBool(filelistsection, "Interface", "AllowAdvancedPageRangeSyntax", T._("Allow advanced page range syntax"), advpgsyntax, new bool?(false));
                chb.HelpTooltip = T._("Enable advanced page range syntax for entering Microsoft Word-style customized page ranges with Page and Chapter numbers. For example: p1s1, p1s2, p2s3-p8s3\n\nNote: This feature only works with DOC and DOCX file formats and is not compatible with Single Print Job mode.");
                ItemBase pr;
                // When a General/PageRange item exists, the checkbox is moved next to it,
                // validation starts from the stored flag and later toggles go through CancelVal.
                // Without that item the checkbox stays but drives no validation.
                pr = cond.stateBase.TryGetItem("General", "PageRange");
                if ((cond.m_ContextBase = (pr as PageRangeListItem)) != null)
                {
                    cond.stateBase.TryMoveItem(chb, cond.m_ContextBase);
                    cond.m_ContextBase.ValidationRule = advpgsyntax ? PageRangeComboBox.ValidationRuleType.NoSubsets : PageRangeComboBox.ValidationRuleType.Simple;
                    chb.OnChange += cond.CancelVal;
                }
                cond.SortVal(filelistsection, printsection);
                tester.m_RoleComparator._InstanceComparator.ps.Set_PageLayout_PIL(cond.stateBase, in from);
                cond.SortVal(T._("Page layout"), printsection);
                filelistsection = T._("Multiple pages per sheet");
                // Collage settings are read from the PagesCollage section and turned into items by
                // Tp_DataStructExtender.Set, and the item it returns gets the tooltip.
                flt = Tp_DataStructExtender.Set(Tp_PagesCollage.FromIni(from, "PagesCollage", ""), cond.stateBase, filelistsection, "PagesCollage", "", null);
                flt.HelpTooltip = T._("Arrange several pages of a multipage document (or multiple documents) on a single sheet of paper in 'Multiple pages per sheet mode' or 'Booklet mode'");
                cond.SortVal(filelistsection, printsection);
                tester.m_RoleComparator._InstanceComparator.ps.Set_PaperSources_PIL(cond.stateBase, in from);
                cond.SortVal(T._("Paper sources"), printsection);
                BoolItem servicePagesItem;
                servicePagesItem = null;
                // servicePagesItem starts as null and is passed by ref to the builder; this method
                // does not use it afterwards.
                tester.m_RoleComparator._InstanceComparator.ps.Set_ServicePages_PIL(cond.stateBase, in from, ref servicePagesItem, "Filename with Print Conductor logo", "Cover - folder name", tester.m_RoleComparator._InstanceComparator.Def_AttachmentsCoverPagePageTemplate, map);
                cond.SortVal(T._("Service pages"), printsection);
                // Stored job name, with the same default text ForgotProperty returns. It must be
                // set before Set_SinglePrintJob_PIL, which receives PostVal.
                cond.m_RoleBase = from.GetString("Print", "PrintJobName", "Print Conductor's single print job");
                tester.m_RoleComparator._InstanceComparator.ps.Set_SinglePrintJob_PIL(cond.stateBase, in from, "Print Conductor's single print job", new Func<string, ItemBase>(cond.PostVal));
                cond.SortVal(T._("Single print job mode"), printsection);
                filelistsection = T._("Printer load balancing");
                Tp_DataStructExtender.Set(Tp_PrinterLoadBalancing.FromIni(from, "PrinterLoadBalancing", ""), cond.stateBase, filelistsection, "PrinterLoadBalancing", false);
                cond.SortVal(filelistsection, printsection);
                // Third parent node, Application; docNode is reused to hold it.
                docNode = cond.SortVal(T._("Application"), control);
                filelistsection = T._("On program start");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "CheckForUpdates", T._("Check for updates"), from.GetBool("Interface", "CheckForUpdates", true, 0), new bool?(true));
                flt.HelpTooltip = T._("Allow Print Conductor to automatically check for updates when a new minor or major update is released");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "RestoreLastSession", T._("Restore list of documents from last session"), from.GetBool("Interface", "RestoreLastSession", false, 0), new bool?(false));
                flt.HelpTooltip = T._("Restore the previous session with all files and settings, including individual item settings");
                List<string> stringList;
                stringList = from.GetStringList("Interface", "LoadFoldersAtStart", null);
                // A missing folder list is replaced by a list with one empty string before it
                // reaches the picker.
                if (stringList == null)
                {
                    (stringList = new List<string>(1)).Add("");
                }
                flt = cond.stateBase.AddFolderListPicker(filelistsection, "Interface", "LoadFoldersAtStart", T._("Load files from folders"), stringList, "");
                flt.HelpTooltip = T._("Select a folder with files to be automatically imported to the List of Documents at program startup");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "RememberPrinterNameAndSettings", T._("Load printer and properties used last time"), from.GetBool("Interface", "RememberPrinterNameAndSettings", true, 0), new bool?(true));
                flt.HelpTooltip = T._("Load the same printer as last time (when Print Conductor was closed) and restore the \"Printer Properties\" from the previous session – you will have the same printer settings that were applied last time");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "LoadCustomColumnConfiguration", T._("Load columns from restore point"), from.GetBool("Interface", "LoadCustomColumnConfiguration", false, 0), new bool?(false));
                flt.HelpTooltip = T._("Load previously saved column configuration from a restore point (\"Create restore point\" in the context menu), including displayed columns, their position and width, and sorting of items in the List of Documents.");
                flt = cond.stateBase.AddListBox(filelistsection, "Interface", "OpenMainWindowMode", T._("Open main window"), from.GetInt("Interface", "OpenMainWindowMode", 0, 0), new int?(0), new List<Tuple<string, int>>(2)
                {
                    new Tuple<string, int>(T._("On center of primary display"), 0),
                    new Tuple<string, int>(T._("On previous position"), 1)
                });
                flt.HelpTooltip = T._("Decide how you want the main window of Print Conductor to open when you launch the program, and where it should be positioned on the screen");
                cond.SortVal(filelistsection, docNode);
                filelistsection = T._("User interface");
                string asfmsg;
                // Here the format is applied after T._ returns, unlike the corrupted-file message
                // in Load.
                asfmsg = string.Format(T._("Allow only 1 copy of {0} at a time"), "Print Conductor");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "AllowOnly1CopyOfAppAtATime", asfmsg, from.GetBool("Interface", "AllowOnly1CopyOfAppAtATime", true, 0), new bool?(true));
                flt.HelpTooltip = T._("Allow only one instance of Print Conductor to run at a time");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "ShowPrintedInfoDialog", T._("Show printed info dialog"), from.GetBool("Interface", "ShowPrintedInfoDialog", true, 0), new bool?(true));
                flt.HelpTooltip = T._("Show dialog after processing all items in the List of Documents");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "ShowPauseDialog", T._("Show \"Job is paused\" dialog"), from.GetBool("Interface", "ShowPauseDialog", false, 0), new bool?(false));
                flt.HelpTooltip = T._("If this setting is set to \"Yes\", a dialog window with information about processed files will appear if printing the List of Documents is paused by clicking the orange \"Pause\" button in the middle of the process");
                flt = cond.stateBase.AddCustomDialogPicker(filelistsection, "Interface", "", T._("Preview pane"), (CustomDialogData)new TaskProcessor.Communicator.CustomDialogData<PrintConductor.Messages.QueueModel>(in from, "Interface", null));
                flt.HelpTooltip = T._("Preview pane settings");
                // Values are -1 None, 0 History and 1 Watermark; FlushAlgo casts the stored int to
                // SpecialAttr with the same -1 default.
                flt = cond.stateBase.AddListBox(filelistsection, "Interface", "AdditionalPane", T._("Additional pane"), from.GetInt("Interface", "AdditionalPane", -1, 0), new int?(-1), new List<Tuple<string, int>>(3)
                {
                    new Tuple<string, int>("None", -1),
                    new Tuple<string, int>("History", 0),
                    new Tuple<string, int>("Watermark", 1)
                });
                flt.HelpTooltip = T._("Additional pane type");
                string curlang;
                // The current language comes from the install INI's Install section, default "en",
                // not from the INI being edited.
                curlang = tester.templateComparator.loadedIni.GetString("Install", "Language", "en", 0);
                flt = cond.stateBase.AddCustomDialogPicker(filelistsection, "Interface", "Language", T._("Interface language"), (CustomDialogData)new TaskProcessor.Communicator.LanguageSelector(in from, curlang));
                flt.HelpTooltip = T._("Switch the interface language");
                flt = cond.stateBase.AddListBox(filelistsection, "Interface", "StartButtonBehavior", T._("Enable \"Start Printing\" button when"), from.GetInt("Interface", "StartButtonBehavior", 0, 0), new int?(0), new List<Tuple<string, int>>(2)
                {
                    new Tuple<string, int>("Items are added", 0),
                    new Tuple<string, int>("Items are selected", 1)
                });
                flt.HelpTooltip = T._("Change the \"Start Printing\" button behavior. \"Items are selected\" makes the button active only when at least one item in the List of Documents is selected");
                List<Tuple<int, string>> list2;
                // Ids 0 to 11 label the fields that can be chosen for the item settings dialog.
                list2 = new List<Tuple<int, string>>()
                {
                    new Tuple<int, string>(0, T._("Copies")),
                    new Tuple<int, string>(1, T._("Duplex mode")),
                    new Tuple<int, string>(2, T._("Page orientation")),
                    new Tuple<int, string>(3, T._("Page range")),
                    new Tuple<int, string>(4, T._("Paper source")),
                    new Tuple<int, string>(5, T._("Paper source for selected pages")),
                    new Tuple<int, string>(6, T._("Paper size")),
                    new Tuple<int, string>(7, T._("Scale mode")),
                    new Tuple<int, string>(8, T._("Color mode")),
                    new Tuple<int, string>(9, T._("Custom text")),
                    new Tuple<int, string>(10, T._("Multiple pages per sheet")),
                    new Tuple<int, string>(11, T._("Printer profile"))
                };
                List<int> svInts;
                svInts = new List<int>()
                {
                    0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11
                };
                List<int> selInts;
                // svInts lists all twelve ids and is the fallback when the INI has no
                // SeparateSettingsFields, so by default every field is selected.
                selInts = from.GetIntList("Interface", "SeparateSettingsFields") ?? svInts;
                flt = cond.stateBase.AddListBoxMultiSelect(filelistsection, "Interface", "SeparateSettingsFields", T._("List of settings for \"Item settings\" dialog window"), ref selInts, ref svInts, ref list2, false);
                flt.HelpTooltip = T._("Adjust which settings to show in the \"Item settings\" dialog window (right-click any file in the List of Documents and choose \"Item settings...\") according to your preferences.");
                cond.SortVal(filelistsection, docNode);
                // Items for files and folders: the downloads default, a lambda forwarding to
                // HelperComparator.DefineUtils, and the same three default skip masks that
                // FlushAlgo seeds.
                tester.m_RoleComparator._InstanceComparator.ps.Set_PrintingFilesAndFolders_PIL(cond.stateBase, in from, "%USERPROFILE%\\Downloads\\%APPNAME%", (string x) => PrintConductor.Consumers.HelperComparator.DefineUtils(x), "~$*.*\n*.db\ndesktop.ini");
                filelistsection = T._("Files and folders");
                cond.stateBase.AddSeparator(filelistsection);
                flt = cond.stateBase.AddCustomDialogPicker(filelistsection, "Interface", "AddDocumentsDialogInitialFolder", T._("Initial folder for \"Add documents\""), (CustomDialogData)new TaskProcessor.Communicator.InitialFolderSelector(in from, "AddDocumentsDialogInitialFolder", null));
                flt.HelpTooltip = T._("\"Add documents\" dialog initial folder");
                flt = cond.stateBase.AddCustomDialogPicker(filelistsection, "Interface", "AddFolderDialogInitialFolder", T._("Initial folder for \"Add folder\""), (CustomDialogData)new TaskProcessor.Communicator.InitialFolderSelector(in from, "AddFolderDialogInitialFolder", null));
                flt.HelpTooltip = T._("\"Add folder\" dialog initial folder");
                // Closed with the label looked up again rather than with filelistsection; the two
                // hold the same text at this point.
                cond.SortVal(T._("Files and folders"), docNode);
                filelistsection = T._("Task processor");
                tester.m_RoleComparator._InstanceComparator.Set_GeneralSection_PIL(cond.stateBase, in from, filelistsection, new string[] { "Timeout", "LeaksLimitMb", "RestartAfterJobs", "EnableCustomScripts", "DisabledHelpers", "RasterImageHelperId", "RebexMHT2PDFHelperId", "PdfExtractAttachmentsHelperId", "MsgExtractAttachmentsHelperId", "FileList2IniHelperId", "TryUseActiveComInstance" });
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "WaitUntilPrinterQueueIsEmpty", T._("Wait until printer queue is empty"), from.GetBool("Interface", "WaitUntilPrinterQueueIsEmpty", false, 0), new bool?(false));
                flt.HelpTooltip = T._("Print the next file only when the printer queue is empty");
                // Seconds spinner from 0 to 0x7fffffff (int.MaxValue) in steps of 1, matching the
                // int that FlushAlgo reads for this key.
                flt = cond.stateBase.AddLongUpDown(filelistsection, "Interface", "WaitBeforePrintingEachDocument", T._("Wait before printing each document"), from.GetInt("Interface", "WaitBeforePrintingEachDocument", 0, 0), new long?(0L), 0L, 0x7fffffffL, 1L, "{0} sec");
                flt.HelpTooltip = T._("Wait before printing each document");
                cond.SortVal(filelistsection, docNode);
                filelistsection = T._("Internet connection");
                flt = cond.stateBase.AddString(filelistsection, "Interface", "UserName", T._("User name"), from.GetString("Interface", "UserName", null, 0));
                flt.HelpTooltip = T._("Username for printing files from the web (URL as a source)");
                flt = cond.stateBase.AddString(filelistsection, "Interface", "Password", T._("Password"), from.GetString("Interface", "Password", null, 0));
                flt.HelpTooltip = T._("Password for printing files from the web (URL as a source)");
                cond.SortVal(filelistsection, docNode);
                filelistsection = T._("Statistics");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "ShowPrintEstimationDialog", T._("Show print estimation report"), from.GetBool("Interface", "ShowPrintEstimationDialog", false, 0), new bool?(false));
                flt.HelpTooltip = T._("Before a batch print session starts, you can invoke the \"Print estimation report\". It shows what documents and document types will be printed, how many pages are estimated to print, and how much paper will be used");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "ShowColorAndBWColumns", T._("Show number of color and B/W pages"), from.GetBool("Interface", "ShowColorAndBWColumns", false, 0), new bool?(false));
                flt.HelpTooltip = T._("Display \"Color pages\" and \"BW pages\" columns in the \"Print estimation report\". They show how many color and black-and-white pages will be printed in the current session");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "PagesNumber_ExactButSlowly", T._("Show exact number of pages"), from.GetBool("Interface", "PagesNumber_ExactButSlowly", false, 0), new bool?(false));
                flt.HelpTooltip = T._("Print Conductor accesses every file within a List of Documents to get information about it, checking the number of pages contained in each file. By default, this process is quick, and the number of pages might be incorrect. Enable this setting to increase accuracy (it may take more time)");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "PagesNumber_ConsiderEmbeddedFiles", T._("Include embedded files in the page count"), from.GetBool("Interface", "PagesNumber_ConsiderEmbeddedFiles", false, 0), new bool?(false));
                flt.HelpTooltip = T._("By default, Print Conductor does not include the file attachments into the total page count. But you can enable adding the attached files' page number into the print statistics as well. This applies to email message files with attachments (EML, MSG) and PDF documents with attachments");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "IncludeServicePagesToEstimationReport", T._("Include service pages in the estimation report"), from.GetBool("Interface", "IncludeServicePagesToEstimationReport", true, 0), new bool?(true));
                flt.HelpTooltip = T._("Include service pages to the estimation report");
                cond.stateBase.AddSeparator(filelistsection);
                // List entries come from the PsFieldStatusEnum names produced through
                // HelperComparator.CloneUtils; default 0, which matches FlushAlgo's default for
                // ReportType.
                flt = cond.stateBase.AddListBox(filelistsection, "Interface", "ReportType", T._("Detailed report type"), from.GetInt("Interface", "ReportType", 0, 0), new int?(0), LocalizedEnums.NamesOf<HelperComparator.PsFieldStatusEnum>((HelperComparator.PsFieldStatusEnum x) => PrintConductor.Consumers.HelperComparator.CloneUtils(x)));
                flt.HelpTooltip = T._("Select the type of \"Detailed report\" – a report that is generated after the print session is over: \"Summary\", \"Summary without pages\", \"Summary on each folder\"");
                BoolItem frm;
                frm = cond.stateBase.AddBool(filelistsection, "Interface", "AutoCreateDetailedReportFile", T._("Create a detailed report after a print session"), from.GetBool("Interface", "AutoCreateDetailedReportFile", false, 0), new bool?(false));
                frm.HelpTooltip = T._("Create a detailed report after a print session");
                flt = cond.stateBase.AddFolderPicker(filelistsection, "Interface", "DetailedReportFolder", T._("Detailed report folder"), from.GetString("Interface", "DetailedReportFolder", "", 0));
                flt.HelpTooltip = T._("Save detailed report to the specified folder");
                // The folder picker is registered as a dependency of the auto-create checkbox.
                frm.AddDependencyItem(flt);
                cond.SortVal(T._("Statistics"), docNode);
                filelistsection = T._("Logging");
                // The logging builder receives stateBase by ref.
                tester.contextComparator.Set_PIL(ref cond.stateBase, in from, filelistsection, "Log");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "CollectUsageMetrics", T._("Collect usage metrics"), from.GetBool("Interface", "CollectUsageMetrics", true, 0), new bool?(true));
                flt.HelpTooltip = T._("Check and send non-personal data from the user's PC such as the software version, hardware hash (not unique), OS language, OS name and version");
                cond.SortVal(filelistsection, docNode);
                filelistsection = T._("On program exit");
                BoolItem cmp;
                // The box shows the inverse of the stored value, and InverseOnSave flips it back
                // on save. Example: stored true is shown as false, and saving it unchanged writes
                // true again.
                cmp = cond.stateBase.AddBool(filelistsection, "Interface", "RestorePrinterPropertiesOnExit", T._("Keep changes to printer properties"), !from.GetBool("Interface", "RestorePrinterPropertiesOnExit", true, 0), new bool?(false));
                cmp.InverseOnSave = true;
                cmp.HelpTooltip = T._("Save changes made to printer properties in Print Conductor. If it's disabled, the printer's settings will return to the initial state (before they were changed through Print Conductor) after exiting the program");
                flt = cond.stateBase.AddBool(filelistsection, "Interface", "ShowRestoreLastSessionDialog", T._("Show restore last session dialog"), from.GetBool("Interface", "ShowRestoreLastSessionDialog", true, 0), new bool?(true));
                flt.HelpTooltip = T._("When quitting Print Conductor, open a dialog suggesting to load the current List of Documents again in the next session");
                cond.SortVal(filelistsection, docNode);
                // Every group has been closed, so m_RecordBase holds all items, while the tree
                // under control holds them grouped.
                return cond.m_RecordBase;
            }

            /// <summary>
            /// ForEach callback that appends one mask to the live skip list; FlushAlgo clears the
            /// list just before, so masks do not pile up across loads.
            /// </summary>
            private void EnableProperty(string param)
            {
                this.testsContainer.m_RoleComparator._ReaderComparator.Add(param);
                return;
            }

            /// <summary>
            /// Decides whether the settings file must be recreated. It returns true when the file
            /// does not exist, or when the file was last written before the install time; in that
            /// case the file and last.flist beside it are deleted first. Any exception during the
            /// check yields false and keeps the file.
            /// </summary>
            private bool AddProperty()
            {
                bool result;
                if (!base.FilePath.FileExists())
                {
                    result = true;
                }
                else
                {
                    try
                    {
                        DateTime installTime;
                        // Install time is stored as a long in DateTime.ToBinary form. A missing
                        // value gives FromBinary(0), which is DateTime.MinValue, and no write time
                        // is earlier than that, so the file is kept.
                        installTime = DateTime.FromBinary(this.testsContainer.templateComparator.loadedIni.GetLong("Install", "InstallTime", 0L));
                        DateTime wtime;
                        // If the write time cannot be read, the condition is false and the file is
                        // kept.
                        if (LongFile.TryGetLastWriteTime(base.FilePath, out wtime) && wtime < installTime)
                        {
                            base.FilePath.DeleteFile();
                            LongPath.Combine(base.FolderPath, "last.flist").DeleteFile();
                            return true;
                        }
                    }
                    catch
                    {
                    }
                    result = false;
                }
                return result;
            }
        }
    }
}
