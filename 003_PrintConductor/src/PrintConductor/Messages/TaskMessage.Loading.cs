/*
 * Converts an INI file list into a numbered-section list and loads files or saved records into the
 * window's observable FileList. It also supplies printers for load balancing and drives the
 * window's State machine. MapContainer rewrites its input file in place, expanding wildcards and
 * mapping per-file print options into F_n sections. MoveContainer sets the state to
 * LoadingFromFile, feeds each path or record to a RepositoryWatcher while checking for Terminated,
 * then returns to Idle and logs the load counts. For load balancing, LogoutContainer fills
 * interpreter.available, GetContainer hands the selection to m_Tokenizer, and ConnectContainer
 * asks m_Tokenizer for the next printer. PrintWatcher is the single place where the state changes
 * and bindings are notified.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Controls;
using System.Windows.Threading;
using PrintConductor.Common;
using Utils;
using Utils.Controls;
using Clipboard = System.Windows.Clipboard;
using DataFormats = System.Windows.DataFormats;
using IDataObject = System.Windows.IDataObject;

namespace PrintConductor.Messages
{
	// ReSharper disable once RedundantExtendsListEntry
	// ReSharper disable once UseNameofExpression
	public partial class TaskMessage : Window, INotifyPropertyChanged
	{
// ReSharper disable once UnusedMember.Local
// ReSharper disable once UnusedMethodReturnValue.Local
		private RC MapContainer(string key)
		{
			// The list is read from the path in key, and the converted list is saved back to that
			// same path at the end, so the source file is replaced.
			IniFile ini = new IniFile();
			if (!ini.LoadFromFile(key))
				return RC.CANT_LOAD_FILE;

			int items = ini.GetInt("FileList", "Items");
			// With zero items nothing is written, so the file on disk is left as it was.
			if (items == 0)
				return RC.NOTHING_TO_DO;

			// fl is built from scratch: a FileList-PC header section with version 7.0, plus one
			// F_n section per output entry. Its Items value is rewritten once the loop is done.
			IniFile fl = new IniFile();
			string cfg = "FileList-PC";
			fl.SetFloat(cfg, "FLVersion", 7.0m);
			fl.SetInt(cfg, "Items", items);

			// i walks the source sections I1..In, while key_a numbers the output sections from
			// F_0. If I1 matches three files, they become F_0, F_1 and F_2, and I2 becomes F_3.
			for (int i = 0, key_a = 0; i < items; ++i)
			{
				string section = String.Format("I{0}", i+1), key_b = String.Format("F_{0}", key_a);

				string s = ini.GetString(section, "file").Trim();
				// A "pause" entry (any case) becomes a Pause section with no path or settings.
				if (s.Equals("pause", StringComparison.InvariantCultureIgnoreCase))
				{
					fl.SetString(key_b, "Type", "Pause");
					++key_a;
					continue;
				}

				// Addresses starting with http skip wildcard expansion, so any wildcard characters
				// in them stay literal.
				bool bIsWeb = s.StartsWith("http", StringComparison.InvariantCultureIgnoreCase);

				List<String> files4 = null;
				if (!bIsWeb && s.IsWildCard())
				{
					// The directory part is searched for the file-name pattern, including
					// subfolders when recurseSubfolders is set. The first match takes this entry's
					// section, and the rest are kept in files4 to be cloned after all settings are
					// written.
					List<String> sl = LongDirectory.GetWildcardFiles(LongPath.GetDirectoryName(s), LongPath.GetFileName(s), m_Object.recurseSubfolders ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
					if (sl.IsNullOrEmpty())
					{
						++key_a;
						continue;
					}

					s = sl[0];
					if (sl.Count > 1)
						files4 = sl.GetRange(1, sl.Count - 1);
				}


				fl.SetStrings(key_b, "Type", "File", "Waiting");
				fl.SetString (key_b, "Path", s);


                // Set as soon as any option below maps to a value. The HasSeparateSettings flag is
                // written only in that case.
                bool hasSeparateSettings = false;

				// Copies
				string v = ini.GetString(section, "copies").Trim();
				int value;
				// Copies is written only when the text parses as an integer, so "two" or a blank
				// value writes nothing.
				if (!v.IsNullOrEmpty() && int.TryParse(v, out value))
				{
					fl.SetInt(key_b, "Copies", value);
					hasSeparateSettings = true;
				}
		    
				// DuplexMode
				v = ini.GetString(section, "duplex").Trim().ToLowerInvariant();
				if (!v.IsNullOrEmpty())
				{
					// The value -1 marks "no recognized value". Since v is lower-cased, "LONG
					// edge" falls into the default case and maps to Long through the substring
					// test. "vertical" maps to Long and "horizontal" to Short.
					DuplexMode value2 = (DuplexMode) (-1);
					switch (v)
					{
						case "simplex":
							value2 = DuplexMode.Simplex;
							break;
						case "vertical":
							value2 = DuplexMode.Long;
							break;
						case "horizontal":
							value2 = DuplexMode.Short;
							break;
						default:
							if (v.Contains("long"))
								value2 = DuplexMode.Long;
							else if (v.Contains("short"))
								value2 = DuplexMode.Short;
							break;
					}

					if (value2 != (DuplexMode) (-1))
					{
						fl.SetInt(key_b, "DuplexMode", (int) value2);
						hasSeparateSettings = true;
					}
				}
		    
				// PageOrientation
				v = ini.GetString(section, "orientation").Trim().ToLowerInvariant();
				if (!v.IsNullOrEmpty())
				{
					// Unspecified acts as the "not recognized" marker. Only the exact words
					// portrait and landscape are written.
					PageOrientation value2 = PageOrientation.Unspecified;
					switch (v)
					{
						case "portrait":
							value2 = PageOrientation.Portrait;
							break;
						case "landscape":
							value2 = PageOrientation.Landscape;
							break;
					}
					if (value2 != PageOrientation.Unspecified)
					{
						fl.SetInt(key_b, "PageOrientation", (int) value2);
						hasSeparateSettings = true;
					}
				}

				// Pages
				v = ini.GetString(section, "pages").Trim();
				if (!v.IsNullOrEmpty())
				{
					// The page range text is copied verbatim, without being parsed here.
					fl.SetString(key_b, "PageRange", v);
					hasSeparateSettings = true;
				}

				// Tray
				v = ini.GetString(section, "trayname").Trim();
				if (!v.IsNullOrEmpty())
				{
					// The tray name is compared case-insensitively with the names in the printer
					// settings' PaperSources, and the key of the first match is stored. A name
					// that matches nothing writes nothing.
					foreach (var kv in m_Object.ps.PaperSources)
					{
						if (kv.Value.Equals(v, StringComparison.InvariantCultureIgnoreCase))
						{
							fl.SetInt(key_b, "SourceTrayID", kv.Key);
							hasSeparateSettings = true;
							break;
						}
					}
				}

				// Size
				v = ini.GetString(section, "papersize").Trim();
				if (!v.IsNullOrEmpty())
				{
					// Paper sizes are matched the same way against PaperSizes, storing the
					// matching key as PaperSizeID.
					foreach (var kv in m_Object.ps.PaperSizes)
					{
						if (kv.Value.Equals(v, StringComparison.InvariantCultureIgnoreCase))
						{
							fl.SetInt(key_b, "PaperSizeID", kv.Key);
							hasSeparateSettings = true;
							break;
						}
					}
				}

				// Color
				v = ini.GetString(section, "color").Trim().ToLowerInvariant();
				if (!v.IsNullOrEmpty())
				{
					// Only "color" and "grayscale" are accepted; anything else leaves the -1
					// marker and writes nothing.
					PrinterColorMode value2 = (PrinterColorMode) (-1);
					switch (v)
					{
						case "color":
							value2 = PrinterColorMode.Color;
							break;
						case "grayscale":
							value2 = PrinterColorMode.Grayscale;
							break;
					}
					if (value2 != (PrinterColorMode) (-1))
					{
						fl.SetInt(key_b, "ColorMode", (int) value2);
						hasSeparateSettings = true;
					}
				}
		    
				// Pages collage
				v = ini.GetString(section, "collage_xy").Trim().ToLowerInvariant();
				if (!v.IsNullOrEmpty())
				{
					// "booklet" becomes a booklet layout of 2 by 1 pages, written through Set into
					// the section named key_b plus ".PagesCollage".
					if (v.Equals("booklet", StringComparison.InvariantCultureIgnoreCase))
					{
						var b = new TaskProcessor.Communicator.Tp_PagesCollage
						{
							enabled    = true,
                            bookletMode = true,
							horPagesOnTheSheet = 2,
							verPagesOnTheSheet = 1
						};
						b.Set(fl, key_b + ".PagesCollage");
						hasSeparateSettings = true;
					}
					else if (v.Contains("x"))
					{
						// "2x3" splits into horizontal 2 and vertical 3. "2x3x4" gives three parts
						// and "ax3" fails to parse, so neither writes anything.
						string[] values = v.Split('x');
						int value2, value3;
						if (values != null && values.Length == 2 && int.TryParse(values[0], out value2) && int.TryParse(values[1], out value3))
						{
							var b = new TaskProcessor.Communicator.Tp_PagesCollage
							{
								enabled            = true,
								horPagesOnTheSheet = value2,
								verPagesOnTheSheet = value3
							};
							b.Set(fl, key_b + ".PagesCollage");
							hasSeparateSettings = true;
						}
					}
				}
		    
				// Custom Text
				var cTexts = ini.EnumNames(section, "customtext");
				if (cTexts != null)
				{
					foreach (var cText in cTexts)
					{
						v = ini.GetString(section, cText).Trim();
						if (!string.IsNullOrWhiteSpace(v))
						{
							// The customtext prefix is removed, and a parenthesized number becomes
							// an underscore suffix. "customtext(3)" gives "(3)", then "_3", so the
							// key is CustomText_3, while "customtext2" gives CustomText2. Blank
							// values are skipped.
							string number = cText.TrimStart("customtext", true, StringComparison.OrdinalIgnoreCase);
							if (number.StartsWith("("))
							{
								number = "_" + number.TrimStart("(", true, StringComparison.OrdinalIgnoreCase).TrimEnd(")", true, StringComparison.OrdinalIgnoreCase);
							}

							fl.SetString(key_b, "CustomText" + number, v);
							hasSeparateSettings = true;
						}
					}
				}

				if (hasSeparateSettings)
					fl.SetBool(key_b, "HasSeparateSettings", true);

				// The clones are parsed from a text snapshot of the finished section, so each
				// extra match gets an independent copy.
				if (!files4.IsNullOrEmpty())
				{
					// ReSharper disable once PossibleNullReferenceException
					var content4 = fl.Clone(key_b).ToString();
					foreach (var f in files4)
					{
						// Each extra wildcard match gets its own section, cloned from the first
						// match's section so that the type, the status and every per-file setting
						// carry over, with only Path replaced. key_a is pre-incremented, so with
						// three matches the sections come out as F_n, F_n+1 and F_n+2, and the
						// outer ++key_a below starts the next entry at F_n+3.
						string k = string.Format("F_{0}", ++key_a);
						
						// The snapshot is re-parsed for every match, renamed to the new section,
						// given its own Path, and merged into fl.
						var iniObj = IniFileEx.FromString(content4);
						iniObj.RenameSection(key_b, k, true);
						iniObj.SetString(k, "Path", f);
						fl.Add(IniFile.FromString(iniObj.ToString()), true);
					}
				}
				// Moves past this entry's section; for an expanded wildcard, it moves past the
				// last clone.
				++key_a;
			}

			// Items is recomputed as the number of sections in fl minus the header. With no
			// collage options, two source entries where the first matched three files give four F
			// sections, so Items is 4.
			fl.SetInt(cfg, "Items", fl.GetSectionCount() - 1);
		    
			if (!fl.SaveToFile(key))
				return RC.CANT_SAVE_FILE;

			return RC.OK;
		}
        /// <summary>
        /// The getter follows m_Tokenizer.enabled. The setter ignores its value and only raises the
        /// change notification so bindings read the getter again; LoadBalancingHidden below is its
        /// inverse.
        /// </summary>
        public Visibility LoadBalancingVisible
        {
            get
            {
                return !m_Tokenizer.enabled ? Visibility.Collapsed : Visibility.Visible;
            }
            set
            {
                OnPropertyChanged("LoadBalancingVisible");
            }
        }

        public Visibility LoadBalancingHidden
        {
            get
            {
                return !m_Tokenizer.enabled ? Visibility.Visible : Visibility.Collapsed;
            }
            set
            {
                OnPropertyChanged("LoadBalancingHidden");
            }
        }

        public bool MoveFromLeft
        {
            // True when the same printer may not be selected more than once.
            get { return !m_Tokenizer.allowTheSamePrinterMultipleSelect; }
        }

        /// <summary>
        /// Rebuilds interpreter.available from the installed printers, each paired with a
        /// PrinterWrapper. If no printers are found it returns before Clear, so the previous list
        /// stays.
        /// </summary>
        private void LogoutContainer()
        {
            PoolWatcher watcher = new PoolWatcher();
            watcher._MessageWatcher = this;
            var printers = PrinterWrapper.GetInstalledPrinters();
            if (printers.IsNullOrEmpty())
                return;

            SelectPrinters_cdp.Dialog.userData = interpreter;
            var q = printers.Select(printer => new Tuple<String, Object>(printer, new PrinterWrapper(printer)))
                .ToList();

            interpreter.available.Clear();
            // Without multi-select, printers already in interpreter.selected are removed from the
            // offer through Except on the tuples.
            if (m_Tokenizer.allowTheSamePrinterMultipleSelect)
                interpreter.available.AddRange(q);
            else
                interpreter.available.AddRange(q.Except(interpreter.selected).ToList());
            
            watcher.DisableList();

            CustomDialogPickerBase picker = SelectPrinters_cdp.Dialog;

            // Wiring happens only when the dialog is a SublistSelection_PickerControl. The watcher
            // then reacts to ValueChanged through CalcList.
            watcher._ParamWatcher = picker as SublistSelection_PickerControl;
            if (watcher._ParamWatcher != null)
            {
                watcher._ParamWatcher.TryGetFromUserData();
                SelectPrinters_cdp.ValueChanged += watcher.CalcList;
                SelectPrinters_cdp.RefreshGUI();
            }
        }
        
        internal void GetContainer()
        {
            // Only the printer names are passed on, each with a null byte array.
            m_Tokenizer.SetPrinters(interpreter.selected.Select(printer => new Tuple<String, Byte[]>(printer.Item1, null))
                .ToList());
        }

        /// <summary>
        /// Returns false when load balancing is off, the printer list is empty, or no next printer
        /// can be chosen. On success it sets PrinterName and logs the choice.
        /// </summary>
        internal bool ConnectContainer()
        {
            if (!m_Tokenizer.enabled)
                return false;

            if (m_Tokenizer.IsEmpty())
            {
                ((IXLogger)config).Warning("Load balancing: list of printers is empty");
                return false;
            }

            Tuple<String, Byte[]> printer;
            if (!m_Tokenizer.TryGetNextPrinter(out printer))
            {
                if (!m_Tokenizer.ErrorDetails.IsNullOrEmpty())
                    ((IXLogger)config).Error("Load balancing: can't determine next printer\n" + m_Tokenizer.ErrorDetails);
                else
                    ((IXLogger)config).Error("Load balancing: can't determine next printer");
                return false;
            }

            m_Object.ps.PrinterName = printer.Item1;

            SelectPrinters_cdp.ShowCustomTitle(printer.Item1);
			// Pumps pending UI work so the new title shows before the caller goes on.
			Utils.Func.DoEvents();

            if (!m_Tokenizer.Details.IsNullOrEmpty())
            {
                // The tokenizer's details are traced under the "choice" info record, and output is
                // then restored to the normal log.
                var rec = ((XmlLogger)config).RedirectOutputTo(((XmlLogger)config).NewRec_Info(string.Format(@"Load balancing choice: ""{0}""", printer.Item1)));
                ((IXLogger)          config).Trace(m_Tokenizer.Details);
                ((XmlLogger)config).RestoreOutput(rec);
            }
            else
			    ((IXLogger)config).Info(string.Format(@"Load balancing choice: ""{0}""", printer.Item1));

            return true;
        }

        public Visibility LoadFilesPanelVisible
        {
            get
            {
                // Visible only while loading from file and after the setter has stored Visible in
                // _Registry.
                if (ForgotWatcher() == State.LoadingFromFile && _Registry)
                    return Visibility.Visible;
                return Visibility.Collapsed;
            }
            set
            {
                // Visible also switches the progress bar to indeterminate; Collapsed stops it.
                _Registry = (value == Visibility.Visible);
                LoadFilesPanel_prg.IsIndeterminate = _Registry;
                OnPropertyChanged("LoadFilesPanelVisible");
            }
        }

        /// <summary>
        /// Acts only while loading. Setting Terminated makes the loops in MoveContainer stop before
        /// their next item, and DoEvents lets the UI show the change.
        /// </summary>
        private void ExcludeContainer(Object sender, RoutedEventArgs e) {
            if (ForgotWatcher() == State.LoadingFromFile)
            {
                 LoadFilesPanelVisible = Visibility.Collapsed;
                 PrintWatcher(State.Terminated);
                 Utils.Func.DoEvents();
			}
        }
        
        /// <summary>
        /// Returns the number of entries the RepositoryWatcher counted as loaded. For a T other
        /// than string, cont must be a List&lt;FieldContainer&gt;. The state is LoadingFromFile
        /// during the load and Idle afterwards.
        /// </summary>
        private int MoveContainer<T>(HTMLToken v, IEnumerable<T> cont, List<string> includeFilesMask = null, int deliveryMode = 0)
        {
            RepositoryWatcher<T> slot = new RepositoryWatcher<T>();
            slot.m_FieldWatcher = this;
            slot.m_PredicateWatcher = includeFilesMask;
            slot.regWatcher = deliveryMode;
            slot._ContextWatcher = v;
            slot.templateWatcher = new ExceptionContainerMessage();
            PrintWatcher(State.LoadingFromFile);
            // The list view is detached while items are added and re-attached after the try block,
            // even if loading failed.
            FileList_view.DataContext = null;
            slot.m_TokenWatcher = DateTime.Now;
            try
            {
                if (typeof(T) == typeof(string))
                {
                    foreach (String f in cont as IEnumerable<String>)
                    {
                        if (ForgotWatcher() == State.Terminated)
                            break;

                        // Folders are passed to QueryList; any other path goes to InsertList with
                        // no archive entry.
                        if (f.FolderExists())
                            slot.QueryList(f);
                        else
                            slot.InsertList(f, null, false);
                    }
                }
                else
                {
                    foreach (FieldContainer fee in (cont as List<FieldContainer>))
                    {
                        if (ForgotWatcher() == State.Terminated)
                            break;

                        // Pause and disabled records become placeholder entries added directly,
                        // without going through InsertList.
                        if (fee.importerContainer == PrintConductor.Visitors.AccountContainer.PrincipalPermissionMode.Pause)
                        {
							FileList.Add(PrintConductor.Visitors.AccountContainer.PushException());
							continue;
						}
						if (fee.importerContainer == PrintConductor.Visitors.AccountContainer.PrincipalPermissionMode.Disable)
						{
							FileList.Add(PrintConductor.Visitors.AccountContainer.DisableException(fee.predicateContainer));
							continue;
						}

                        Archive.Entry arcEntry = null;
                        // An archive entry is built only when the record names an archive,
                        // carrying its path, size and times.
                        if (!fee.regContainer.IsNullOrEmpty())
                        {
                            arcEntry = new Archive.Entry
                            {
                                path               = fee.predicateContainer,
                                archive            = fee.regContainer,
                                duplicateIndex     = fee._TokenContainer,
                                size               = fee._StateContainer,
                                lastModifiedTime   = fee.roleContainer,
                                mailDeliveryTime   = fee.invocationContainer
                            };
                        }

                        int j   = slot.InsertList(fee.predicateContainer, arcEntry, false, fee);
                        // A result of -1 means the file was not added. Otherwise saved per-file
                        // fields are copied onto the new entry; methodContainer is only overridden
                        // when positive and writerContainer only when non-null.
                        if (j != -1)
                        {
                            FileList[j].ValidateAlgo(fee.m_ContextContainer);
                            if (fee.interceptorContainer > 0)
                                FileList[j].methodContainer = fee.interceptorContainer;
                            FileList[j].m_BroadcasterContainer = fee._CodeContainer;
                            FileList[j].m_InfoContainer = fee.m_ComposerContainer;
                            FileList[j]._ProxyContainer = fee.m_DescriptorContainer;
                            FileList[j].m_RulesContainer = fee.helperContainer;
                            FileList[j].m_ManagerContainer = fee._InstanceContainer;
                            if (fee.statusContainer != null)
                                FileList[j].writerContainer = fee.statusContainer;
                        }
                    }
                }
            }
			catch (Exception exc)
			{
				// The full exception is logged under an "Error loading files" record, and entries
				// added before the failure stay in the list.
				var r = ((XmlLogger)config).RedirectOutputTo(((XmlLogger)config).NewRec_Error("Error loading files"));
				((IXLogger)config).Error(exc.ToString());
				((XmlLogger)config).RestoreOutput(r);
			}
			FileList_view.DataContext = FileList;
            LoadFilesPanelVisible = Visibility.Collapsed;
            PrintWatcher(State.Idle);

            // A summary is logged only when the attempted and loaded counts differ; AssetList is
            // deferred until the UI is idle. With 10 attempted, 7 loaded and 2 not found,
            // wrongCount is 1.
            if (slot.templateWatcher.methodModel != slot.templateWatcher.broadcasterModel)
            {
                Dispatcher.BeginInvoke(new Action(slot.AssetList), DispatcherPriority.ContextIdle);
                ((IXLogger)config).Info(string.Format("{0} file(s) attempt to load. Successfully loaded {1} file(s)", slot.templateWatcher.methodModel, slot.templateWatcher.broadcasterModel));
                if (slot.templateWatcher._WriterModel > 0)
                    ((IXLogger)config).Warning(string.Format("{0} file(s) are not found", slot.templateWatcher._WriterModel));
                int wrongCount = slot.templateWatcher.methodModel - (slot.templateWatcher.broadcasterModel + slot.templateWatcher._WriterModel);
                if (wrongCount > 0)
                    ((IXLogger)config).Warning(string.Format("{0} file(s) not loaded", wrongCount));
            }

            if (slot.templateWatcher.m_InfoModel > 0)
            {
                // At most ten names are listed. When there are exactly eleven, the eleventh
                // follows "..."; with twelve or more, only the first ten appear.
                int i = Math.Min(slot.templateWatcher.watcherWatcher.Count, 10);
                string errDetails = null;
                for (int j = 0; j < i; ++j)
                    errDetails += slot.templateWatcher.watcherWatcher[j] + "\n";
                if (slot.templateWatcher.watcherWatcher.Count == 11)
                    errDetails += "...\n" + slot.templateWatcher.watcherWatcher[10];
                ((XmlLogger)config).WarningWithDetails(string.Format("{0} file(s) of a prohibited type were not loaded", slot.templateWatcher.m_InfoModel), errDetails);
            }

            return slot.templateWatcher.broadcasterModel;
        }
        /// <summary>return false - include this file</summary>
        private bool RunContainer(String f, in List<string> includeFilesMask)
        {
            // Only the file name is tested. Global exclude patterns win first. When a mask list is
            // given, the name must match one of its patterns, and an empty mask excludes
            // everything. With exclude "*.tmp" and mask "*.pdf", a.tmp and a.doc are skipped and
            // a.pdf is kept.
            string fileName = LongPath.GetFileName(f);
            foreach (string r in m_Facade._ReaderComparator)
            {
                if (fileName.IsMatchFilenameWithWildCards(r, false))
                    return true;
            }
            if (includeFilesMask != null)
            {
                foreach (string r in includeFilesMask)
                {
                    if (fileName.IsMatchFilenameWithWildCards(r, false))
                        return false;
                }
                return true;
            }
            return false;
        }
        /// <summary>
        /// Returns SKIP_FILE, CanPrintFile's code, FILE_NOT_FOUND, CANT_OPEN_FILE or PREV_DOCUMENT
        /// without adding anything. OK sets consumer to the new entry's index; on every other
        /// result consumer stays -1.
        /// </summary>
        private RC ViewContainer(string first, out AppId cfg, out int consumer, in List<string> includeFilesMask, int deliveryMode, in Archive.Entry arcEntry, in FieldContainer fee)
        {
            cfg = AppId.Unknown;
            consumer = -1;

            if (RunContainer(first, in includeFilesMask))
                return RC.SKIP_FILE;

            RC rc;
            FileType fileType;
            if (!m_Object.CanPrintFile(first, out fileType, out cfg, out rc))
                return rc;

            PrintConductor.Visitors.AccountContainer t;
            try
            {
                // A local file must exist on disk; an archive entry is built from its stored
                // metadata instead.
                if (arcEntry == null)
				{
					LongFileInfo fileInfo;
					LongFileInfo.TryGetFileInfo(first, out fileInfo);
					if (!fileInfo.Exists)
						return RC.FILE_NOT_FOUND;
					t = new PrintConductor.Visitors.AccountContainer(fileType, fileInfo, deliveryMode);

                    if (fee != null && fee.m_ComposerContainer == PrintConductor.Visitors.AccountContainer.Status.Error)
                    {
                        t.factoryContainer = fee._RecordContainer;
                    }

                    // For email and fax, the delivery time comes from the saved record when one is
                    // given. Otherwise it is read from the file's metadata, but only if the
                    // constructor left it at MinValue.
                    if ((t.consumerContainer == FileType.EMAIL || t.consumerContainer == FileType.FAX) && IsMailDeliveryTimeVisible)
                    {
                        if (fee != null)
						{
                            if (fee.invocationContainer.HasValue)
                                t.systemContainer = fee.invocationContainer.Value;
                        }
                        else if (t.systemContainer == DateTime.MinValue)
                            t.systemContainer = RestartContainer(first);
                    }
				}
				else
					t = new PrintConductor.Visitors.AccountContainer(fileType, arcEntry);
            }
            catch
            {
                return RC.CANT_OPEN_FILE;
            }
			int fl = FileList.Count;
			FileList.Add(t);
			// When the collection keeps contents unique and the count did not grow, the add was
			// refused as a duplicate.
			if (FileList.UniqueContent && FileList.Count == fl)
				return RC.PREV_DOCUMENT;
			consumer = FileList.Count - 1;
			return RC.OK;
		}

        /// <summary>
        /// Reads MessageDeliveryTime from the file's MSG metadata as a binary-encoded DateTime and
        /// converts it to local time. It returns MinValue when the read fails, the key is missing
        /// or the value does not parse, and it also makes the loading panel visible.
        /// </summary>
        public DateTime RestartContainer(string config)
        {
	        Dictionary<string, string> msgData = null;
	        List<string> names = null;
	        LoadFilesPanelVisible = Visibility.Visible;
	        if (m_Object.GetFileMetadata(config, ref names, "MSG", ref msgData, false) == RC.OK)
	        {
		        try
		        {
			        if (msgData?.ContainsKey("MSG.MessageDeliveryTime") == true && long.TryParse(msgData["MSG.MessageDeliveryTime"], out var mdt))
			        {
				        var messageDeliveryTimeContainer = DateTime.FromBinary(mdt);
				        messageDeliveryTimeContainer = messageDeliveryTimeContainer.ToLocalTime();
				        return messageDeliveryTimeContainer;
			        }
		        }
		        catch
		        {
		        }
	        }

	        return DateTime.MinValue;
        }

        /// <summary>
        /// Gets the subject and delivery time from MSG metadata. It returns true whenever the
        /// metadata was read into a dictionary, even if neither key is present, leaving that output
        /// null.
        /// </summary>
        internal bool CompareContainer(string last, out DateTime? caller, out string helper)
        {
	        Dictionary<string, string> msgData = null;
	        List<string> names = null;
	        caller = null;
			helper = null;
            LoadFilesPanelVisible = Visibility.Visible;
            if (m_Object.GetFileMetadata(last, ref names, "MSG", ref msgData, false) == RC.OK)
			{
				try
				{
					if (msgData != null)
					{
						if (msgData.ContainsKey("MSG.Subject"))
							helper = msgData["MSG.Subject"];
						if (msgData.ContainsKey("MSG.MessageDeliveryTime") && long.TryParse(msgData["MSG.MessageDeliveryTime"], out var mdt))
                        {
                            var messageDeliveryTime = DateTime.FromBinary(mdt);
                            caller = messageDeliveryTime.ToLocalTime();
                        }
						return true;
					}
				}
				catch
				{
				}
			}
            return false;
        }

		#region INotifyPropertyChanged members

		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// A null name raises the event without a property name, which WPF bindings treat as all
		/// properties having changed.
		/// </summary>
		internal virtual void OnPropertyChanged(string instance = null)
		{
		    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(instance));
		}

		#endregion

		// ReSharper disable once InconsistentNaming
		[SpecialName()]
		private PrintConductor.Common.ErrorComparator FlushModel()
		{
			// dic is created on first use. On the UI thread InitModel runs directly; otherwise
			// UpdateModel runs synchronously through the window's Dispatcher.
			if (dic == null)
			{
				if (Application.Current.Dispatcher.CheckAccess())
					InitModel();
				else
					Dispatcher.Invoke(new Action(UpdateModel));
			}
			return dic;
		}

		public Utils.ObservableUniqueCollection<PrintConductor.Visitors.AccountContainer> FileList
		{
			// The list is stored on m_Facade. The setter skips assigning the same instance and
			// raises no notification.
			get { return m_Facade.codeComparator; }
			private set
			{
				if (!ReferenceEquals(m_Facade.codeComparator, value))
				{
					m_Facade.codeComparator = value;
				}
			}
		}

		public Visibility Visibility_0
        {
            get
            {
                // Shows the empty-list hint once the window is past Uninitialized and the list has
                // no entries.
                if (ForgotWatcher() != State.Uninitialized && FileList.Count <= 0)
                    return Visibility.Visible;
                return Visibility.Collapsed;
            }
        }

        [SpecialName()]
        public State ForgotWatcher()
        {
            return @event;
        }

        /// <summary>
        /// Once the state is Closing, later calls are ignored. Leaving Working resets progress,
        /// entering Paused calls ValidateComparator, and leaving Paused calls TestComparator. Going
        /// from Working to Paused does all three steps in that order.
        /// </summary>
        [SpecialName()]
        public void PrintWatcher(State key)
        {
            if (@event == State.Closing)
                return;

            if (@event == State.Working && key != State.Working)
                @field.ProgressValue = 0;
            if (@event != State.Paused && key == State.Paused)
                ValidateComparator();
            else if (@event == State.Paused && key != State.Paused)
                TestComparator();
            @event = key;

            // Closing runs PublishContainer instead of the notifications. Any other state sets the
            // taskbar to Paused while Working and Normal otherwise, then refreshes the bound
            // properties.
            if (@event == State.Closing)
                PublishContainer();
            else
			{
				@field.ProgressState = @event == State.Working ? System.Windows.Shell.TaskbarItemProgressState.Paused : System.Windows.Shell.TaskbarItemProgressState.Normal;
				OnPropertyChanged("IsUserActivityEnabled");
				OnPropertyChanged("IsStartStopButtonEnabled");
				OnPropertyChanged("CanUpdateNonEmptyList");
				OnPropertyChanged("SBInfo_Status");
				OnPropertyChanged("SBInfo_List");
				OnPropertyChanged("DnDVisible");
				OnPropertyChanged("StartStopBtnProperty");
				OnPropertyChanged("StartBtnText_ToolTip");
                if (m_Facade._StatusComparator.enabled)
                {
                    SelectPrinters_cdp.RefreshGUI();
                }
            }
        }

        public bool IsUserActivityEnabled
        {
            get
            {
                // User actions are allowed only when Idle or Working.
                return ForgotWatcher() == State.Idle || ForgotWatcher() == State.Working;
            }
        }
	}
}
