/*
 * Helper types and handlers for the TaskMessage window's print workflow: deleting a processed
 * source file, resolving a macro-expanded output folder, preparing and queuing a custom cover
 * page, checking that a file to print exists, and opening printer property dialogs. The small
 * sealed classes hold state such as the owner window, lists and the current job, so that their
 * methods can be passed as callbacks; for example, MarkForPrinting is handed to
 * EditOperationsHelper.EnumAllEditOperations. Both printer dialogs share _Ref, which keeps a
 * printer's devmode from before its first change when RestorePrinterPropertiesOnExit is set. Each
 * dialog's new devmode is then made the printer default on a background task.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using PrintConductor.Common;
using PrintConductor.Visitors;
using TaskProcessor.Communicator;
using Utils;
using Utils.Controls;

namespace PrintConductor.Messages
{
	public partial class TaskMessage : Window, INotifyPropertyChanged
	{
		private sealed partial class ConsumerWatcher {
			/// <summary>
			/// A source taken from an archive is removed from that archive using the rule's source
			/// password. If the delete succeeds and param.filesCount is zero afterwards, the
			/// archive path is added to m_ManagerWatcher. Any other source is deleted from disk; in
			/// both branches true means the delete succeeded.
			/// </summary>
			internal bool DeleteSourceFile(ref SingletonContainerMessage message) {
				if (!message._AnnotationWatcher.Archive.IsNullOrEmpty()) {
					Archive.ExtractFileParam param = new Archive.ExtractFileParam { srcPwd = rulesWatcher.m_Object.srcPwd, duplicateIndex = message._AnnotationWatcher.PrepareAlgo() };
					RC rc = Archive.DeleteFile(message._AnnotationWatcher.ConcatAlgo(), message._AnnotationWatcher.Archive, null, rulesWatcher.m_Object.TempFolderPath, param);
					if (rc == RC.Success && param.filesCount == 0) {
						m_ManagerWatcher.Add(message._AnnotationWatcher.Archive);
					}
					return rc == RC.Success;
				}
				return FSExtensions.DeleteFile(message._AnnotationWatcher.ConcatAlgo());
			}
			/// <summary>
			/// A configured folder with no '*' is returned as is, without checking that it exists.
			/// Otherwise macros are expanded against the source file path, and the folder is
			/// created if it is missing; a failed create is logged and returns
			/// CantCreateOutputFolder.
			/// </summary>
			internal RC GetOutputFolder(string filepath, out string outFolder) {
				outFolder = _MethodWatcher.folder;
				if (!outFolder.Contains("*")) {
					return RC.Success;
				}
				MacrosWrapper macros = new MacrosWrapper { srcFilepath = filepath };
				outFolder = macros.Expand(outFolder, null, null);
				if (!FSExtensions.FolderExists(outFolder) && !FSExtensions.CreateFolder(outFolder)) {
					rulesWatcher.config.Error(string.Format("({0}) Can't create output folder: \"{1}\"", _MethodWatcher.action, outFolder));
					return RC.CantCreateOutputFolder;
				}
				return RC.Success;
			}
		}
		private sealed class EditOperationSectionCollector {
			public List<string> sections;
			public TaskMessage owner;
			/// <summary>
			/// Matches the enumeration callback signature but keeps only section names whose
			/// processor is HtmlStamp, ImageStamp or PdfStamp.
			/// </summary>
			internal void CollectSection(ProcId pid, string sect, int idx, Tp_Base baseWmrk) {
				if (pid == ProcId.HtmlStamp || pid == ProcId.ImageStamp || pid == ProcId.PdfStamp) {
					sections.Add(sect);
				}
			}
			internal void RemoveSection(string section) {
				owner.mapping.RemoveSection(section);
			}
		}
		private sealed class PrinterSortApplier {
			public List<Tuple<GridViewColumnHeader, bool>> sortHeaders;
			public TaskMessage owner;
			/// <summary>
			/// Reapplies each stored header and direction pair in list order, so the last pair is
			/// the one applied most recently.
			/// </summary>
			internal void Apply() {
				foreach (Tuple<GridViewColumnHeader, bool> b in sortHeaders) {
					owner.RateComparator(b.Item1, b.Item2, true);
				}
			}
		}
		private sealed class CoverPageFileJob {
			public string coverFile;
			public TaskMessage owner;
			public bool temporaryFile;
			public MacrosWrapper macros;
			public string printingFile;
			public SinglePrintJob job;
			public List<StatisticPrnItem> failedFiles;
			/// <summary>
			/// A null parse is split into two errors: FileNotFound when the path does not exist,
			/// WrongFormat otherwise. An ini without General/CoverPage set to true is also rejected
			/// as WrongFormat.
			/// </summary>
			internal RC LoadCoverPageFile(out IniFile cover) {
				CoverPageSectionMarker marker = new CoverPageSectionMarker();
				marker.coverJob = this;
				cover = IniFile.FromFile(coverFile);
				if (cover == null) {
					if (!FSExtensions.FileExists(coverFile)) {
						owner.config.Error("Cover page file not found");
						return RC.FileNotFound;
					}
					owner.config.Error("The cover page file is not in the correct format");
					return RC.WrongFormat;
				}
				if (!cover.GetBool("General", "CoverPage", false, 0)) {
					owner.config.Error("The cover page file is not in the correct format");
					return RC.WrongFormat;
				}
				// On success coverFile is replaced by a temporary blank A4 PDF path, and
				// temporaryFile marks it as such; the parsed ini is returned only through the out
				// parameter.
				coverFile = MakeTempCoverPath("pdf");
				LongFile.WriteAllBytes(coverFile, Const.BlankA4_PDF);
				temporaryFile = true;
				// The marker needs the ini before the enumeration, because every stamp section it
				// visits is edited in that same object.
				marker.cover = cover;
				EditOperationsHelper.EnumAllEditOperations(cover, marker.MarkForPrinting, false);
				return RC.Success;
			}
			internal string MakeTempCoverPath(string ext) {
				// The file name is built from CalcThread(printingFile) with the Custom cover type,
				// inside the object's temp folder.
				return LongPath.Combine(owner.m_Object.TempFolderPath, Printer.MakeCoverFilename(CalcThread(printingFile), CoverPageType.Custom, ext));
			}
			/// <summary>
			/// The three cover-page flags are saved, switched off while AddFile queues the cover
			/// file, and then restored. As a result, AddFile runs with all of them false for this
			/// one file.
			/// </summary>
			internal RC PrintCoverPageFile(IniFile additionalIni) {
				bool printCoverPage = owner.m_Object.PrintCoverPage;
				bool printEndCoverPage = owner.m_Object.PrintEndCoverPage;
				bool printCoverPageBeforeAttachments = owner.m_Object.PrintCoverPageBeforeAttachments;
				owner.m_Object.PrintCoverPage = owner.m_Object.PrintEndCoverPage = owner.m_Object.PrintCoverPageBeforeAttachments = false;
				RC rc = job.AddFile(coverFile, null, null, null, null, additionalIni, null);
				owner.m_Object.PrintCoverPage = printCoverPage;
				owner.m_Object.PrintEndCoverPage = printEndCoverPage;
				owner.m_Object.PrintCoverPageBeforeAttachments = printCoverPageBeforeAttachments;
				// A failed cover is recorded with coverFile as both the source path and the
				// printed path, together with the returned code.
				if (rc != RC.Success) {
					failedFiles.Add(new StatisticPrnItem { srcFilepath = coverFile, filepath = coverFile, rc = rc });
				}
				return rc;
			}
		}
		private sealed class CoverPageSectionMarker {
			public IniFile cover;
			public CoverPageFileJob coverJob;
			/// <summary>
			/// Stamp sections are flagged ForPrinting. For HtmlStamp, the Template value is also
			/// rewritten with macros expanded through the cover job's MacrosWrapper. Other
			/// processor ids are left untouched.
			/// </summary>
			internal void MarkForPrinting(ProcId pid, string sect, int idx, Tp_Base tpbase) {
				switch (pid) {
				case ProcId.HtmlStamp:
					cover.SetBool(sect, "ForPrinting", true, 0);
					cover.SetString(sect, "Template", coverJob.macros.Expand(cover.GetString(sect, "Template", "", 0), null, null), 0);
					break;
				case ProcId.ImageStamp:
				case ProcId.PdfStamp:
					cover.SetBool(sect, "ForPrinting", true, 0);
					break;
				}
			}
		}
		private sealed class EncoderHeaderMatch {
			public GridViewColumnTagData tag;
			public TaskMessage owner;
			public MenuItem menuItem;
			/// <summary>
			/// Casts the column header and its Tag directly, so a column whose header is not a
			/// GridViewColumnHeader carrying GridViewColumnTagData throws instead of returning
			/// false.
			/// </summary>
			internal bool HasSameUid(GridViewColumn column) {
				return ((GridViewColumnTagData)((GridViewColumnHeader)column.Header).Tag).Uid == tag.Uid;
			}
		}
		private sealed class EncoderSortApplier {
			public GridViewColumnHeader header;
			public EncoderHeaderMatch match;
			internal void Apply() {
				// The menu item's name chooses the direction: "Ascending" sorts ascending, and any
				// other name sorts descending.
				match.owner.RateComparator(header, match.menuItem.Name == "Ascending", false);
			}
		}
		/// <summary>
		/// The existence check runs only when policy is false and the item is not inside an
		/// archive. If the file is missing, a dialog offers three outcomes: Close stops the run and
		/// marks the item Canceled; Browse gives the item the chosen path and continues; anything
		/// else logs FileNotFound. Both failing outcomes return false.
		/// </summary>
		private async Task<bool> CheckPrintFileAsync(AccountContainer item) {
			if (!policy && item.Archive.IsNullOrEmpty() && !FSExtensions.FileExists(item.ConcatAlgo())) {
				Manager fd = new Manager {Owner = this};
				fd.LogoutBase(item.ConcatAlgo());
				fd.CloneBase();
				switch (fd.ConnectBase()) {
				case Manager.XmlSeverityType.Close:
					PrintWatcher(StructModelVisitor.Stopped);
					item.factoryContainer = RC.Canceled;
					return false;
				case Manager.XmlSeverityType.Browse:
					item.AssetException(fd.MapBase());
					break;
				default:
					config.Error("File \"" + item.ConcatAlgo() + "\" not found");
					item.factoryContainer = RC.FileNotFound;
					return false;
				}
			}
			await DisableThread("OnStartPrintFile", item);
			return true;
		}
		/// <summary>
		/// The printer's current devmode is read before the dialog opens so it can be kept for
		/// restoring later. When savePrinterSettings is set and the stored settings are a byte
		/// array, the advanced dialog opens seeded with them. Otherwise the plain dialog is used.
		/// </summary>
		private async void ShowLoadBalancingPrinterProperties(Tuple<string, object> printer, int idx) {
			ExporterContainerDic state = new ExporterContainerDic();
			state._DatabaseWatcher = printer;
			byte[] currentDevmode = PrinterWrapper.GetDevmode(state._DatabaseWatcher.Item1);
			byte[] savedDevmode = ((Tp_PrinterLoadBalancing)m_Tokenizer).savePrinterSettings ? state._DatabaseWatcher.Item2 as byte[] : null;
			bool failed;
			bool ok = savedDevmode != null
				? PrinterWrapper.AdvancedPrinterPropertiesDialog(WindowExtensions.GetWindowHandle(this), state._DatabaseWatcher.Item1, savedDevmode, out failed, out state.mapperWatcher, out state.m_ClientWatcher)
				: PrinterWrapper.PrinterPropertiesDialog(WindowExtensions.GetWindowHandle(this), state._DatabaseWatcher.Item1, out failed, out state.mapperWatcher, out state.m_ClientWatcher);
			if (failed) {
				config.Error("PLB.Call ShowPrinterProperties dialog failed. " + state.mapperWatcher + "\n");
				return;
			}
			if (!ok) {
				return;
			}
			config.ExcludeProperty("\"PLB.Printer properties\" button clicked. dialog OK", true);
			// Only the first change per printer is recorded, so _Ref keeps the settings from
			// before any edit in this session.
			if (m_Object.RestorePrinterPropertiesOnExit && !_Ref.ContainsKey(state._DatabaseWatcher.Item1)) {
				_Ref[state._DatabaseWatcher.Item1] = currentDevmode;
			}
			if (state.m_ClientWatcher.IsNullOrEmpty()) {
				return;
			}
			// The new devmode replaces the entry at idx in the selected printer list, and
			// GetContainer is called after the replacement.
			if (((Tp_PrinterLoadBalancing)m_Tokenizer).savePrinterSettings) {
				((List<Tuple<string, object>>)interpreter.selected)[idx] = new Tuple<string, object>(state._DatabaseWatcher.Item1, state.m_ClientWatcher);
				GetContainer();
			}
			// Setting the default runs on the thread pool. The success message and any warnings
			// collected in mapperWatcher are written together under one redirected log record.
			if (await Task.Run<bool>(state.CallList)) {
				XmlLogger.Rec rec = config.RedirectOutputTo(config.NewRec_Info(string.Format("Printer \"{0}\": the default settings are set successfully", state._DatabaseWatcher.Item1)));
				if (!state.mapperWatcher.IsNullOrEmpty()) {
					config.Warning("PLB.Some problems have been discovered:\n" + state.mapperWatcher);
				}
				config.RestoreOutput(rec, null);
			} else {
				config.Error(string.Format("PLB.Printer \"{0}\": set PrinterSettingsAsDefault() failed\n{1}", state._DatabaseWatcher.Item1, state.mapperWatcher));
			}
		}
		async void SelectPrinter_btn_ClickAsync(object sender, RoutedEventArgs e) {
			await ConnectComparator(true);
		}
		private async void PrinterProperties_btn_Click(object sender, RoutedEventArgs e) {
			StateComparatorConsumer state = new StateComparatorConsumer();
			state._InvocationWatcher = this;
			PrintSettings ps = m_Object.ps;
			// Fills ps.Devmode first, so that the value kept in _Ref for restoring is the
			// printer's settings rather than null.
			if (ps.Devmode == null) {
				ps.Devmode = PrinterWrapper.GetDevmode(m_Object.ps.PrinterName);
			}
			byte[] devmode;
			bool failed;
			// The dialog is opened for the printer named in the combo box text.
			bool ok = PrinterWrapper.PrinterPropertiesDialog(WindowExtensions.GetWindowHandle(this), SelectPrinter_cbx.Text, out failed, out state._ImporterWatcher, out devmode);
			if (failed) {
				config.Error("Call PrinterProperties dialog failed. " + state._ImporterWatcher + "\n");
				return;
			}
			if (!ok) {
				return;
			}
			config.ExcludeProperty("\"Printer properties\" button clicked. dialog OK", true);
			if (m_Object.RestorePrinterPropertiesOnExit && !_Ref.ContainsKey(m_Object.ps.PrinterName)) {
				_Ref[m_Object.ps.PrinterName] = m_Object.ps.Devmode;
			}
			// The dialog result is stored even when it is empty; an empty result only skips the
			// step that sets it as the printer default.
			m_Object.ps.Devmode = devmode;
			if (m_Object.ps.Devmode.IsNullOrEmpty()) {
				return;
			}
			if (await Task.Run<bool>(state.PublishList)) {
				XmlLogger.Rec rec = config.RedirectOutputTo(config.NewRec_Info("Printer \"" + m_Object.ps.PrinterName + "\": the default settings are set successfully"));
				if (!state._ImporterWatcher.IsNullOrEmpty()) {
					config.Warning("Some problems have been discovered:\n" + state._ImporterWatcher);
				}
				config.RestoreOutput(rec, null);
			} else {
				config.Error("Printer \"" + m_Object.ps.PrinterName + "\": set PrinterSettingsAsDefault() failed\n" + state._ImporterWatcher);
			}
		}
	}
}
