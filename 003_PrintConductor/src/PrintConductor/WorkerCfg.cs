/*
 * Holds one worker's print options as fields, reads and writes them in an INI section, and builds
 * the editor rows that show them. Load and Save use the same keys, and both also touch the fixed
 * sections "PagesCollage", "TextWatermark" and "WebOption" whatever section is passed. Two lookup
 * tables map tray and paper-size ids to names. RetrieveTrays fills them from PrinterSettings the
 * first time they are needed. Changing the printer name clears these tables and the cached
 * DEVMODE. The PrinterName setter also resets the tray and paper choices that were read from the
 * previous printer. The preferred-helper map only keeps choices that differ from the first helper
 * the Printer lists for a file type.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.Linq;
using System.Text;
using Utils;
using Utils.Controls;
using Utils.Localization;
using TaskProcessor;
using TaskProcessor.Communicator;
using PrinterResolution = Utils.PrinterResolution;

namespace PrintConductor
{
	partial class WorkerCfg
	{
		internal PrintAttachments printAttachments = PrintAttachments.AfterMainDocument;
		internal PrinterColorMode colorMode = PrinterColorMode.AsInPrinter;
		internal int copyCount = 1;
		internal AutoRotation autoRotation = AutoRotation.Clockwise;
		internal bool scaleToFitPage;
		internal bool keepSpecialLayoutOnScaling;
		internal bool printAreaMargins;
		internal bool bolderHumanFriendlyOutput;
		internal CollationMode collationMode = CollationMode.ByDocuments;
		internal DuplexMode duplexMode = DuplexMode.AsInPrinter;
		/// <summary>
		/// The first page defaults to a page-size-based tray, while the later trays default to the
		/// document's own choice.
		/// </summary>
		internal SourceTrayId firstPageSourceTrayId = SourceTrayId.PageSizeBased;
		internal SourceTrayId interPageSourceTrayId = SourceTrayId.AsInDocument;
		internal SourceTrayId lastPageSourceTrayId = SourceTrayId.AsInDocument;
		internal SourceTrayId バックカバーの用紙トレイ = SourceTrayId.AsInDocument;
		/// <summary>
		/// Left at the enum's zero value here, but Load defaults it to PageRangeSelection.All when
		/// the entry is absent.
		/// </summary>
		internal PageRangeSelection pageRangeSelection;
		internal PageOrientation pageOrientation = PageOrientation.AsInDocument;
		internal PaperSizeId paperSizeId = PaperSizeId.AsInPrinter;
		internal ReversePrintOrderMode reversePrintOrderMode;
		internal PrinterResolution printerResolution = PrinterResolution.AsInPrinter;
		/// <summary>
		/// Left at the enum's zero value here, but Load defaults it to ScaleMode.Shrink.
		/// </summary>
		internal ScaleMode zoomScaleMode;
		internal Position horizontalPosition;
		internal Position verticalPosition;
		internal int marginLeft;
		internal int marginTop;
		/// <summary>
		/// Saved under the key suffix mainSfx, and read with paramHvSfx as its fallback.
		/// </summary>
		internal Paper.PD customPaper = new Paper.PD();
		// The INI entry of the user-defined paper size, and the paper it falls back to.
		const string mainSfx = "CustomPaper";
		const string paramHvSfx = "Default";
		/// <summary>All files of a run go to the printer as one job (SinglePrintJob).</summary>
		internal bool singleJob;
		/// <summary>0: one cover sheet for all copies of a file; otherwise one for each copy.</summary>
		internal int CoverSheetCopies;
		internal bool jobLogInclusion;
		/// <summary>
		/// Defaults to true, matching the default Load and the editor use.
		/// </summary>
		internal bool jobLogDetailedInclusion = true;
		internal CoverPageMode coverPageMode;
		/// <summary>
		/// Maps a paper name to a tray id, taken from the "Tray.N" entries that Load reads and Save
		/// writes.
		/// </summary>
		internal Dictionary<string, int> trays = new Dictionary<string, int>();
		/// <summary>
		/// Only holds file types whose chosen helper is not the first candidate in
		/// printer.FileHelpers. Types that use the first helper are absent.
		/// </summary>
		internal Dictionary<FileType, HelperId> preferredHelper = new Dictionary<FileType, HelperId>();

		/// <summary>
		/// Read from and written to the fixed "PagesCollage" section, not the worker's section; wm
		/// uses "TextWatermark" the same way.
		/// </summary>
		internal Tp_PagesCollage poses = new Tp_PagesCollage();
		internal Tp_PrintTextWatermark wm = new Tp_PrintTextWatermark();

		internal ScaleMode webPageScaleMode = ScaleMode.AsIs;

		/// <summary>
		/// Keys are the symbolic SourceTrayId values cast to int plus the printer's
		/// PaperSource.RawKind values. The table is empty until RetrieveTrays fills it, and
		/// printerSettings_init empties it again.
		/// </summary>
		Dictionary<int, string> nameOf_SourceTrayIdOrPaperSourceRawKind = new Dictionary<int, string>();
		/// <summary>
		/// Built like the tray table, but from PaperSizeId values and PaperSize.RawKind values.
		/// </summary>
		Dictionary<int, string> nameOf_PaperSizeIdOrPaperKind = new Dictionary<int, string>();

		/// <summary>
		/// A new PrinterSettings refers to the system default printer until PrinterName or Load
		/// assigns a name.
		/// </summary>
		internal PrinterSettings printerSettings = new PrinterSettings();

		/// <summary>
		/// Supplies FileHelpers, the per-file-type helper candidates that Load and FillPropertyList
		/// check against.
		/// </summary>
		readonly Printer printer;

		/// <summary>
		/// Returns the cached table and fills it on first use. If RetrieveTrays fails, a localized
		/// "unavailable" entry is added under key 0. Entries added before the failure stay in the
		/// table. Because the table is then no longer empty, no retry happens until
		/// printerSettings_init clears it.
		/// </summary>
		internal Dictionary<int, string> NameOf_SourceTrayIdOrPaperSourceRawKind()
		{
			if (nameOf_SourceTrayIdOrPaperSourceRawKind.IsEmpty() && !RetrieveTrays())
				nameOf_SourceTrayIdOrPaperSourceRawKind[0] = T._("(使用不可)");
			return nameOf_SourceTrayIdOrPaperSourceRawKind;
		}
		/// <summary>
		/// Same lazy fill as the tray table. RetrieveTrays fills both tables, so calling either
		/// accessor can fill the other.
		/// </summary>
		internal Dictionary<int, string> NameOf_PaperSizeIdOrPaperKind()
		{
			if (nameOf_PaperSizeIdOrPaperKind.IsEmpty() && !RetrieveTrays())
				nameOf_PaperSizeIdOrPaperKind[0] = T._("(使用不可)");
			return nameOf_PaperSizeIdOrPaperKind;
		}

		/// <summary>
		/// Fills each table that is still empty. The three or two symbolic choices go in first,
		/// then one entry per printer source or size keyed by its RawKind; a RawKind equal to a
		/// symbolic id overwrites that name. Any exception from PrinterSettings returns false,
		/// leaving whatever was added so far.
		/// </summary>
		internal bool RetrieveTrays()
		{
			try
			{
				if (nameOf_SourceTrayIdOrPaperSourceRawKind.IsEmpty())
				{
					nameOf_SourceTrayIdOrPaperSourceRawKind[(int)SourceTrayId.AsInPrinter] = LocalizedEnums.GetNameOf_NL_SourceTrayId(SourceTrayId.AsInPrinter);
					nameOf_SourceTrayIdOrPaperSourceRawKind[(int)SourceTrayId.PageSizeBased] = LocalizedEnums.GetNameOf_NL_SourceTrayId(SourceTrayId.PageSizeBased);
					nameOf_SourceTrayIdOrPaperSourceRawKind[(int)SourceTrayId.AsInDocument] = LocalizedEnums.GetNameOf_NL_SourceTrayId(SourceTrayId.AsInDocument);
					foreach (PaperSource ps in printerSettings.PaperSources)
						nameOf_SourceTrayIdOrPaperSourceRawKind[ps.RawKind] = ps.SourceName;
				}

				if (nameOf_PaperSizeIdOrPaperKind.IsEmpty() == true)
				{
					nameOf_PaperSizeIdOrPaperKind[(int)PaperSizeId.AsInPrinter] = LocalizedEnums.GetNameOf_NL_PaperSizeId(PaperSizeId.AsInPrinter);
					nameOf_PaperSizeIdOrPaperKind[(int)PaperSizeId.PageSizeBased] = LocalizedEnums.GetNameOf_NL_PaperSizeId(PaperSizeId.PageSizeBased);
					foreach (PaperSize ps in printerSettings.PaperSizes)
						nameOf_PaperSizeIdOrPaperKind[ps.RawKind] = ps.PaperName;
				}

				return true;
			}
			catch { }
			return false;
		}

		internal string PrinterName
		{
			get
			{
				return printerSettings.PrinterName;
			}
			set
			{
				// The new name is assigned before the comparison, so assigning the same name again
				// changes nothing else.
				string previousName = printerSettings.PrinterName;
				printerSettings.PrinterName = value;
				if (previousName != value)
				{
					// Drops the old printer's DEVMODE and name tables, so they are rebuilt for the
					// new printer and Save fetches a fresh DEVMODE.
					printerSettings_init();

					// Duplex falls back to the printer's own setting if the new printer cannot
					// duplex.
					if (!printerSettings.CanDuplex)
						duplexMode = DuplexMode.AsInPrinter;

					// Positive tray ids are reset to their defaults, because each printer numbers
					// its sources by its own raw kinds.
					if (firstPageSourceTrayId > 0) firstPageSourceTrayId = SourceTrayId.PageSizeBased;
					if (interPageSourceTrayId > 0) interPageSourceTrayId = SourceTrayId.AsInDocument;
					if (lastPageSourceTrayId > 0) lastPageSourceTrayId = SourceTrayId.AsInDocument;
					if (バックカバーの用紙トレイ > 0) バックカバーの用紙トレイ = SourceTrayId.AsInDocument;
					// A specific paper size is kept only if the new printer lists it. The lookup
					// refills the table from the new printer, and a failed lookup leaves only key
					// 0, so the size is reset.
					if (paperSizeId > 0)
						if (NameOf_PaperSizeIdOrPaperKind().ContainsKey((int)paperSizeId) == false)
							paperSizeId = PaperSizeId.AsInPrinter;

					// Paper-to-tray assignments belong to the old printer and are discarded.
					trays.Clear();
				}
			}
		}
		/// <summary>
		/// Raw DEVMODE bytes from the INI or the printer; null means none is cached.
		/// </summary>
		internal byte[] PrinterDevmode { get; set; }
		void printerSettings_init()
		{
			PrinterDevmode = null;
			nameOf_SourceTrayIdOrPaperSourceRawKind.Clear();
			nameOf_PaperSizeIdOrPaperKind.Clear();
		}

		/// <summary>
		/// Every other field starts at its initializer value until Load or a caller sets it.
		/// </summary>
		internal WorkerCfg(Printer printer)
		{
			this.printer = printer;
		}

		/// <summary>
		/// The collage, custom paper and watermark objects are cloned, and both dictionaries are
		/// copied, so editing the clone does not change this instance. The printer settings,
		/// DEVMODE and name tables are not carried over. The clone starts with its own new
		/// PrinterSettings and empty tables.
		/// </summary>
		internal WorkerCfg Clone()
		{
			return new WorkerCfg(printer)
			{
				printAttachments = printAttachments,
				colorMode = colorMode,
				copyCount = copyCount,
				autoRotation = autoRotation,
				scaleToFitPage = scaleToFitPage,
				keepSpecialLayoutOnScaling = keepSpecialLayoutOnScaling,
				printAreaMargins = printAreaMargins,
				bolderHumanFriendlyOutput = bolderHumanFriendlyOutput,
				collationMode = collationMode,
				duplexMode = duplexMode,
				firstPageSourceTrayId = firstPageSourceTrayId,
				interPageSourceTrayId = interPageSourceTrayId,
				lastPageSourceTrayId = lastPageSourceTrayId,
				バックカバーの用紙トレイ = バックカバーの用紙トレイ,
				pageRangeSelection = pageRangeSelection,
				pageOrientation = pageOrientation,
				paperSizeId = paperSizeId,
				reversePrintOrderMode = reversePrintOrderMode,
				printerResolution = printerResolution,
				zoomScaleMode = zoomScaleMode,
				horizontalPosition = horizontalPosition,
				verticalPosition = verticalPosition,
				marginLeft = marginLeft,
				marginTop = marginTop,
				poses = poses.Clone(),
				customPaper = customPaper.Clone(),
				jobLogInclusion = jobLogInclusion,
				coverPageMode = coverPageMode,
				jobLogDetailedInclusion = jobLogDetailedInclusion,
				wm = wm.Clone(),
				webPageScaleMode = webPageScaleMode,
				singleJob = singleJob,
				CoverSheetCopies = CoverSheetCopies,

				trays = new Dictionary<string, int>(trays),
				preferredHelper = new Dictionary<FileType, HelperId>(preferredHelper),
			};
		}

		/// <summary>
		/// Each value falls back to its default when the entry is missing. Integers are cast to
		/// their enums as read.
		/// </summary>
		internal void Load(IniFile ini, string section)
		{
			autoRotation = (AutoRotation)ini.GetInt(section, "AutoRotation", (int)AutoRotation.Clockwise);
			collationMode = (CollationMode)ini.GetInt(section, "Collate", (int)CollationMode.ByDocuments);
			printAttachments = (PrintAttachments)ini.GetInt(section, "PrintAttachments", (int)PrintAttachments.AfterMainDocument);
			copyCount = ini.GetInt(section, "Copies", 1);
			singleJob = ini.GetBool(section, "SingleJob", false);
			CoverSheetCopies = ini.GetInt(section, "CoverSheetCopies", 0);
			duplexMode = (DuplexMode)ini.GetInt(section, "Duplex", (int)DuplexMode.AsInPrinter);
			colorMode = (PrinterColorMode)ini.GetInt(section, "PrinterColor", (int)PrinterColorMode.AsInPrinter);
			printAreaMargins = ini.GetBool(section, "PrintAreaMargins30InMM", false);
			pageRangeSelection = (PageRangeSelection)ini.GetInt(section, "PageRangeSelection", (int)PageRangeSelection.All);
			pageOrientation = (PageOrientation)ini.GetInt(section, "PageOrientation", (int)PageOrientation.AsInDocument);
			paperSizeId = (PaperSizeId)ini.GetInt(section, "PaperSizeId", (int)PaperSizeId.AsInPrinter);
			scaleToFitPage = ini.GetBool(section, "ScaleToFitPage", false);
			keepSpecialLayoutOnScaling = ini.GetBool(section, "KeepSpecialLayoutOnScaling", false);
			reversePrintOrderMode = (ReversePrintOrderMode)ini.GetInt(section, "ReversePrintOrderMode", (int)ReversePrintOrderMode.Direct);
			printerResolution = (PrinterResolution)ini.GetInt(section, "PrinterResolution", (int)PrinterResolution.AsInPrinter);
			zoomScaleMode = (ScaleMode)ini.GetInt(section, "ScaleMode", (int)ScaleMode.Shrink);
			coverPageMode = (CoverPageMode)ini.GetInt(section, "CoverPageMode", (int)CoverPageMode.CoverForEachCopy);
			firstPageSourceTrayId = (SourceTrayId)ini.GetInt(section, "1頁目の用紙トレイ", (int)SourceTrayId.PageSizeBased);
			interPageSourceTrayId = (SourceTrayId)ini.GetInt(section, "2頁以降の用紙トレイ", (int)SourceTrayId.AsInDocument);
			lastPageSourceTrayId = (SourceTrayId)ini.GetInt(section, "最終頁の用紙トレイ", (int)SourceTrayId.AsInDocument);
			バックカバーの用紙トレイ = (SourceTrayId)ini.GetInt(section, "バックカバーの用紙トレイ", (int)SourceTrayId.AsInDocument);
			bolderHumanFriendlyOutput = ini.GetBool(section, "Watermark関連の重要注釈を出力に含める", false);
			horizontalPosition = (Position)ini.GetInt(section, "水平位置", (int)Position.center);
			verticalPosition = (Position)ini.GetInt(section, "垂直位置", (int)Position.center);
			marginLeft = ini.GetInt(section, "左余白値", 0);
			marginTop = ini.GetInt(section, "上余白値", 0);
			customPaper.GetFromIni(ini, section, mainSfx, paramHvSfx);
			jobLogInclusion = ini.GetBool(section, "ジョブログに記録", false);
			jobLogDetailedInclusion = ini.GetBool(section, "ジョブログに記録: 詳しく", true);
			// Each "Tray.N" entry gives the paper name as its text and the tray id through GetInt
			// with index 1, matching how Save writes it. A repeated paper name keeps the last tray
			// id. The "Tray.-1" placeholder that Save writes for an empty table comes back as {"No
			// names": -1}.
			trays.Clear();
			List<string> trayNames = ini.EnumNames(section, @"Tray.");
			if (trayNames.IsNullOrEmpty() == false)
				foreach (string trayName in trayNames)
				{
					string paperName = ini.GetString(section, trayName, "");
					int trayId = ini.GetInt(section, trayName, -1, 1);
					trays[paperName] = trayId;
				}

			// The name is assigned to printerSettings directly rather than through PrinterName.
			// This way the tray and paper choices just loaded are not reset. The caches are still
			// cleared when the name changes.
			string printerName = ini.GetString(section, "PrinterName", "");
			if (printerSettings.PrinterName != printerName)
			{
				printerSettings.PrinterName = printerName;
				printerSettings_init();
			}
			// A DEVMODE is read only when a printer name is set; otherwise any cached one is
			// dropped.
			PrinterDevmode = printerName.IsNullOrEmpty() ? null : ini.GetBlob(section, "PrinterDevMoDe");

			preferredHelper.Clear();
			// The blob is Unicode text holding a small INI whose "PreferredHelper" section has
			// "ft<Type>" entries, the format FillPropertyList's sub-grid produces.
			byte[] hb = ini.GetBlob(section, @"PreferredHelper");
			if (hb != null)
			{
				IniFile iniPreferHelper = IniFile.FromString(Encoding.Unicode.GetString(hb));
				if (iniPreferHelper != null)
					iniPreferHelper.EnumNames(@"PreferredHelper", @"ft")?.ForEach(name =>
					{
						FileType fileType;
						// Substring(2) strips the "ft" prefix; the type name is parsed
						// case-insensitively. Unknown types and types the printer has no helpers
						// for are skipped.
						if (name.Length > 2 && Enum.TryParse(name.Substring(2), true, out fileType) && printer.FileHelpers.ContainsKey(fileType))
						{
							HelperId helperId = (HelperId)iniPreferHelper.GetInt(@"PreferredHelper", name, -1);
							List<HelperId> candidates = printer.FileHelpers[fileType];
							if (candidates.IsNullOrEmpty() == false && helperId != candidates[0]) // only if that item isn't the default item.
								preferredHelper.Add(fileType, helperId);
						}
					});
			}

			// The "ft.<type>" entries that Save writes. The blob (Edit settings' result, put over the
			// current settings) holds the whole choice, so with it they are not read.
			if (hb == null)
			ini.EnumNames(section, @"ft.")?.ForEach(name =>
			{
				// Substring(3) strips "ft."; each value is a helper name written by Save and
				// parsed back with GetEnum. Unparsable values give Unknown and are ignored.
				if (name.Length > 3 && Enum.TryParse(name.Substring(3), true, out FileType fileType) && printer.FileHelpers.ContainsKey(fileType))
				{
					HelperId helperId = ini.GetEnum<HelperId>(section, name, HelperId.Unknown);
					if (helperId != HelperId.Unknown)
					{
						List<HelperId> hIds = printer.FileHelpers[fileType];
						if (hIds.IsNullOrEmpty() == false && helperId != hIds[0])
							preferredHelper[fileType] = helperId;
					}
				}
			});

			// Read from fixed sections, so every configuration shares the collage and watermark
			// settings.
			poses.Get(ini, "PagesCollage", "");
			wm.Get(ini, "TextWatermark", "");
			// Read from the fixed "WebOption" section whatever section is passed, so all
			// configurations share this value; AsIs is the default when absent.
			webPageScaleMode = (ScaleMode)ini.GetInt("WebOption", "ScaleMode", (int)ScaleMode.AsIs);
		}

		/// <summary>
		/// Writes the same keys Load reads. includePrinterDevmode decides whether the DEVMODE blob
		/// is stored as well.
		/// </summary>
		internal void Save(IniFile to, string section, bool includePrinterDevmode)
		{
			to.SetString(section, "PrinterName", PrinterName);
			if (includePrinterDevmode)
			{
				// With no cached DEVMODE, one is fetched for the current printer and cached. If
				// that also yields null, no blob entry is written.
				if (this.PrinterDevmode == null)
					this.PrinterDevmode = PrinterWrapper.GetDevmode(PrinterName);
				if (this.PrinterDevmode != null)
					to.SetBlob(section, "PrinterDevMoDe", this.PrinterDevmode);
			}
			to.SetInt(section, "AutoRotation", (int)autoRotation);
			to.SetInt(section, "PrintAttachments", (int)printAttachments);
			to.SetInt(section, "Collate", (int)collationMode);
			to.SetInt(section, "Copies", copyCount);
			to.SetBool(section, "SingleJob", singleJob);
			to.SetInt(section, "CoverSheetCopies", CoverSheetCopies);
			to.SetInt(section, "Duplex", (int)duplexMode);
			to.SetInt(section, "PrinterColor", (int)colorMode);
			to.SetInt(section, "PageRangeSelection", (int)pageRangeSelection);
			to.SetInt(section, "PageOrientation", (int)pageOrientation);
			to.SetInt(section, "ReversePrintOrderMode", (int)reversePrintOrderMode);
			to.SetInt(section, "PrinterResolution", (int)printerResolution);
			to.SetInt(section, "ScaleMode", (int)zoomScaleMode);
			to.SetInt(section, "CoverPageMode", (int)coverPageMode);
			to.SetInt(section, "水平位置", (int)horizontalPosition);
			to.SetInt(section, "垂直位置", (int)verticalPosition);
			to.SetInt(section, "1頁目の用紙トレイ", (int)firstPageSourceTrayId);
			to.SetInt(section, "2頁以降の用紙トレイ", (int)interPageSourceTrayId);
			to.SetInt(section, "最終頁の用紙トレイ", (int)lastPageSourceTrayId);
			to.SetInt(section, "バックカバーの用紙トレイ", (int)バックカバーの用紙トレイ);
			to.SetInt(section, "PaperSizeId", (int)paperSizeId);
			customPaper.SetToIni(to, section, mainSfx);
			to.SetBool(section, "PrintAreaMargins30InMM", printAreaMargins);
			to.SetBool(section, "ScaleToFitPage", scaleToFitPage);
			to.SetBool(section, "KeepSpecialLayoutOnScaling", keepSpecialLayoutOnScaling);
			to.SetBool(section, "Watermark関連の重要注釈を出力に含める", bolderHumanFriendlyOutput);
			to.SetInt(section, "左余白値", marginLeft);
			to.SetInt(section, "上余白値", marginTop);
			to.SetBool(section, "ジョブログに記録", jobLogInclusion);
			to.SetBool(section, "ジョブログに記録: 詳しく", jobLogDetailedInclusion);
			// Entries are numbered Tray.0 to Tray.(Count-1). Keys and Values of one Dictionary
			// enumerate in the same order, so index i pairs a paper name with its own tray id. For
			// example, {"A4": 260} becomes Tray.0 = "A4" with 260 at index 1.
			if (trays.IsNullOrEmpty() == false)
				for (int i = 0; i < trays.Count; i++)
				{
					to.SetString(section, "Tray." + i, trays.Keys.ElementAt(i));
					to.SetInt(section, "Tray." + i, trays.Values.ElementAt(i), 1);
				}
			else
			{
				// An empty table is stored as a single "Tray.-1" entry holding "No names" and -1.
				to.SetString(section, @"Tray.-1", @"No names");
				to.SetInt(section, @"Tray.-1", -1, 1);
			}
			// Written as "ft.<Type>" = helper name, the form Load reads when no PreferredHelper
			// blob is present.
			foreach (KeyValuePair<FileType, HelperId> pair in preferredHelper)
				to.SetString(section, string.Format(@"ft.{0}", pair.Key), pair.Value.ToString());

			poses.Set(to, "PagesCollage", "");
			wm.Set(to, "TextWatermark", "");
			// Shared by all configurations, matching Load, which reads this fixed section.
			to.SetInt("WebOption", "ScaleMode", (int)webPageScaleMode);
		}

		/// <summary>
		/// Every editor row reads its current value from the given section of from (the one Load and
		/// Save use) and also gets a default, so the editor can mark values that differ from it.
		/// </summary>
		internal void FillPropertyList(PropertyItemList pl, in IniFile from, string section)
		{
			// Copies range from 1 to int.MaxValue in steps of 1, with a default of 1.
			pl.AddLongUpDown(null, section, "Copies", T._("Copies"), from.GetInt(section, "Copies", 1), 1L, 1L, int.MaxValue, 1L, null);
			pl.AddListBox(null, section, "Collate", T._("Collate"), from.GetInt(section, "Collate", (int)CollationMode.ByDocuments), (int)CollationMode.ByDocuments, LocalizedEnums.NamesOf<CollationMode>(LocalizedEnums.GetNameOf_CollationMode));
			pl.AddListBox(null, section, "Duplex", T._("用紙の両面へ印刷する"), from.GetInt(section, "Duplex", (int)DuplexMode.AsInPrinter), (int)DuplexMode.AsInPrinter, LocalizedEnums.NamesOf<DuplexMode>(LocalizedEnums.GetNameOf_DuplexMode));
			pl.AddListBox(null, section, "ReversePrintOrderMode", T._("印刷順序の逆転"), from.GetInt(section, "ReversePrintOrderMode", (int)ReversePrintOrderMode.Direct), (int)ReversePrintOrderMode.Direct, LocalizedEnums.NamesOf<ReversePrintOrderMode>(LocalizedEnums.GetNameOf_ReversePrintOrderMode));

			// Calling the accessor fills both name tables from the printer if they are still
			// empty.
			List<Tuple<string, int>> idOfNames_PaperSizeIdOrPaperKind = Tp_DataStructExtender.ToTupleList(NameOf_PaperSizeIdOrPaperKind(), null);
			pl.AddListBox(null, section, "PaperSizeId", T._("用紙: サイズ"), from.GetInt(section, "PaperSizeId", (int)PaperSizeId.AsInPrinter), (int)PaperSizeId.AsInPrinter, idOfNames_PaperSizeIdOrPaperKind);
			pl.AddListBox(null, section, "PageOrientation", T._("用紙: 向き"), from.GetInt(section, "PageOrientation", (int)PageOrientation.AsInDocument), (int)PageOrientation.AsInDocument, LocalizedEnums.NamesOf<PageOrientation>(LocalizedEnums.GetNameOf_PageOrientation));
			pl.AddEnum(null, section, "PageRangeSelection", T._("印刷対象ページ"), (PageRangeSelection)from.GetInt(section, "PageRangeSelection", (int)PageRangeSelection.All), PageRangeSelection.All);

			pl.AddEnum(null, section, "AutoRotation", T._("自動回転スキャン"), (AutoRotation)from.GetInt(section, "AutoRotation", (int)AutoRotation.Clockwise), AutoRotation.Clockwise);
			pl.AddListBox(null, section, "PrinterColor", T._("印刷ステータスのカラー印刷"), from.GetInt(section, "PrinterColor", (int)PrinterColorMode.AsInPrinter), (int)PrinterColorMode.AsInPrinter, LocalizedEnums.NamesOf<PrinterColorMode>(LocalizedEnums.GetNameOf_PrinterColorMode));
			pl.AddListBox(null, section, "PrinterResolution", T._("印刷ステータスの解像度"), from.GetInt(section, "PrinterResolution", (int)PrinterResolution.AsInPrinter), (int)PrinterResolution.AsInPrinter, LocalizedEnums.NamesOf<PrinterResolution>(LocalizedEnums.GetNameOf_PrinterResolution));
			pl.AddListBox(null, section, "ScaleMode", T._("拡大縮小"), from.GetInt(section, "ScaleMode", (int)ScaleMode.Shrink), (int)ScaleMode.Shrink, LocalizedEnums.NamesOf<ScaleMode>(LocalizedEnums.GetNameOf_ScaleMode));
			pl.AddListBox(null, section, "CoverPageMode", T._("区切りページモード"), from.GetInt(section, "CoverPageMode", (int)CoverPageMode.CoverForEachCopy), (int)CoverPageMode.CoverForEachCopy, LocalizedEnums.NamesOf<CoverPageMode>(LocalizedEnums.GetNameOf_CoverPageMode));
			pl.AddBool(null, section, "ScaleToFitPage", T._("印刷時にページサイズに合わせて縮小"), from.GetBool(section, "ScaleToFitPage", false));
			pl.AddBool(null, section, "KeepSpecialLayoutOnScaling", T._("段組を保持したままページサイズに合わせて調整"), from.GetBool(section, "KeepSpecialLayoutOnScaling", false));
			pl.AddBool(null, section, "Watermark関連の重要注釈を出力に含める", T._("Watermark関連の注釈"), from.GetBool(section, "Watermark関連の重要注釈を出力に含める", false));
			pl.AddListBox(null, section, "水平位置", T._("ビューアーの水平位置"), from.GetInt(section, "水平位置", (int)Position.center), (int)Position.center, LocalizedEnums.GetNamesOf_HorizontalPosition());
			pl.AddListBox(null, section, "垂直位置", T._("ビューアーの垂直位置"), from.GetInt(section, "垂直位置", (int)Position.center), (int)Position.center, LocalizedEnums.GetNamesOf_VerticalPosition());
			pl.AddInt(null, section, "左余白値", T._("左余白値"), from.GetInt(section, "左余白値", 0));
			pl.AddInt(null, section, "上余白値", T._("上余白値"), from.GetInt(section, "上余白値", 0));
			pl.AddBool(null, section, "ジョブログに記録", T._("ジョブログに記録"), from.GetBool(section, "ジョブログに記録", false));
			pl.AddBool(null, section, "ジョブログに記録: 詳しく", T._("ジョブログに記録: 詳しく"), from.GetBool(section, "ジョブログに記録: 詳しく", true));

			pl.AddListBox(null, section, "PrintAttachments", T._("印刷対象"), from.GetInt(section, "PrintAttachments", (int)PrintAttachments.AfterMainDocument), (int)PrintAttachments.AfterMainDocument, LocalizedEnums.NamesOf<PrintAttachments>(LocalizedEnums.GetNameOf_PrintAttachments));

			List<Tuple<string, int>> idOfNames_SourceTrayIdOrPaperSourceRawKind = Tp_DataStructExtender.ToTupleList(NameOf_SourceTrayIdOrPaperSourceRawKind(), null);
			// The first-page list is built with (int)SourceTrayId.AsInDocument as the second
			// argument; the other tray lists pass null.
			List<Tuple<string, int>> idOfNames_FirstPageSourceTrayIdOrPaperSourceRawKind = Tp_DataStructExtender.ToTupleList(NameOf_SourceTrayIdOrPaperSourceRawKind(), (int)SourceTrayId.AsInDocument);
			pl.AddListBox(null, section, "1頁目の用紙トレイ", T._("先頭ページの用紙トレイ"), from.GetInt(section, "1頁目の用紙トレイ", (int)SourceTrayId.PageSizeBased), (int)SourceTrayId.PageSizeBased, idOfNames_FirstPageSourceTrayIdOrPaperSourceRawKind);
			pl.AddListBox(null, section, "2頁以降の用紙トレイ", T._("二ページ目以後の用紙トレイ"), from.GetInt(section, "2頁以降の用紙トレイ", (int)SourceTrayId.AsInDocument), (int)SourceTrayId.AsInDocument, idOfNames_SourceTrayIdOrPaperSourceRawKind);
			pl.AddListBox(null, section, "最終頁の用紙トレイ", T._("最終ページの用紙トレイ"), from.GetInt(section, "最終頁の用紙トレイ", (int)SourceTrayId.AsInDocument), (int)SourceTrayId.AsInDocument, idOfNames_SourceTrayIdOrPaperSourceRawKind);
			pl.AddListBox(null, section, "バックカバーの用紙トレイ", T._("バックカバーの用紙トレイ"), from.GetInt(section, "バックカバーの用紙トレイ", (int)SourceTrayId.AsInDocument), (int)SourceTrayId.AsInDocument, idOfNames_SourceTrayIdOrPaperSourceRawKind);
			pl.AddPaperSizePicker(null, section, mainSfx, T._("ユーザー定義の紙サイズ"), Paper.PD.FromIni(from, section, mainSfx, paramHvSfx), Measurement.Unit.Inch, true);
			pl.AddBool(null, section, "PrintAreaMargins30InMM", T._("PrintAreaMargins30InMM"), from.GetBool(section, "PrintAreaMargins30InMM", false));
			pl.AddBool(null, section, nameof(autoRotation), T._("ユーザー定義の紙サイズ"), from.GetBool(section, nameof(autoRotation), false));
			// nameof gives "PrinterName", the same key Load and Save use.
			pl.AddString(null, section, nameof(PrinterName), T._("プリント先のプリンター"), from.GetString(section, nameof(PrinterName), ""));
			pl.AddBool(null, section, "SingleJob", T._("SingleJob"), from.GetBool(section, "SingleJob", false));
			pl.AddInt(null, section, "CoverSheetCopies", T._("CoverSheetCopies"), from.GetInt(section, "CoverSheetCopies", 0));
			// The DEVMODE is binary and is shown masked and read-only; the row exists only if the
			// entry is present, and it writes the entry back as it was read.
			if (from.EntryExists(section, "PrinterDevMoDe", -1))
			{
				pl.Add(new ReadOnlyEntryItem { Section = section, Name = "PrinterDevMoDe", DisplayName = T._("プリンターの初期化情報"), Entry = from.GetEntry(section, "PrinterDevMoDe"), Text = "|binary data|", Enabled = false });
			}
			// The paper-to-tray table (Tray.N: paper name, tray id) has no editor; its entries are
			// kept as they are.
			foreach (string name in from.EnumNames(section, @"Tray.") ?? new List<string>())
				pl.Add(new ReadOnlyEntryItem { Section = section, Name = name, Entry = from.GetEntry(section, name), Text = from.GetString(section, name, ""), Enabled = false });

			// Rows are made only for file types with at least two helper candidates, since a
			// single candidate leaves nothing to choose.
			PropertyItemList piPreferCmdHelper = new PropertyItemList();
			foreach (KeyValuePair<FileType, List<HelperId>> item in printer.FileHelpers)
				if (item.Value.Count >= 2)
				{
					List<HelperId> candidates = item.Value;
					// Putting the preferred helper in front makes it the row's current value,
					// while item.Value[0] stays the default. For example, [A, B, C] with C
					// preferred gives hIndex 2 and the list [C, B, A]: current C, default A.
					if (preferredHelper.ContainsKey(item.Key))
					{
						int hIndex = candidates.IndexOf(preferredHelper[item.Key]); // hIndex==-1 if no match.
						if (hIndex != -1 && hIndex != 0) // move to super position.
						{
							// The swap works on a copy, so the printer's shared candidate list
							// keeps its order.
							candidates = candidates.ToList(); /* To Clone a sequence into List<>. */
							Func.Swap(candidates, 0, hIndex);
						}
					}
					// Rows use section "PreferredHelper" and keys "ft<Type>" with no dot, the
					// layout Load expects inside the blob.
					piPreferCmdHelper.AddEnum(null, "PreferredHelper", "ft" + item.Key.ToString(), item.Key.ToString().ToUpperInvariant(), candidates[0], item.Value[0], candidates /* an IEnumerable<HelperId> */);
				}
			// The sub-grid is summarised as "TYPE=Helper" pairs built from its own INI data.
			// Its result starts as the current choices (as Load reads them from the blob), so an OK
			// that leaves the sub-grid alone keeps them.
			IniFile preferred = new IniFile();
			foreach (KeyValuePair<FileType, HelperId> pair in preferredHelper)
				preferred.SetInt(@"PreferredHelper", "ft" + pair.Key.ToString(), (int)pair.Value);
			// Builds text such as "PDF=HelperA, DOCX=HelperB" from the sub-grid's INI.
			// Substring(2) drops "ft", and the type is upper-cased. The separator is added before
			// the length check, so text cut after passing 300 characters can end in ", …".
			pl.AddSubGrid(null, section, "PreferredHelper", T._("プリントのために使用するAドットNET関連ヘルパー：初期優先値"), piPreferCmdHelper, preferred, iniData =>
            {
				string v = "";
				List<string> names = iniData.EnumNames("PreferredHelper", "ft");
				if (names != null)
					foreach (string name in names)
					{
						HelperId helperId = (HelperId)iniData.GetInt("PreferredHelper", name, -1);
						v += name.Substring(2).ToUpperInvariant() + "=" + helperId.ToString();
						if (name != names.Last())
							v += ", ";
						if(v.Length > 300)
						{
							v += "…";
							break;
						}
					}
				return v;
			});

            // This row targets the fixed "WebOption" section, the one Load and Save use for
            // webPageScaleMode.
            pl.AddListBox(null, "WebOption", "ScaleMode", T._("拡大縮小"), from.GetInt("WebOption", "ScaleMode", (int)ScaleMode.AsIs), (int)ScaleMode.AsIs, LocalizedEnums.NamesOf<ScaleMode>(LocalizedEnums.GetNameOf_ScaleMode));
			// Collage and watermark rows are built from their fixed sections, matching where Load
			// and Save keep them.
			Tp_DataStructExtender.Set(Tp_PagesCollage.FromIni(from, "PagesCollage", ""), pl, "PagesCollage", "PagesCollage", "");
			Tp_DataStructExtender.Set(Tp_PrintTextWatermark.FromIni(from, "TextWatermark", ""), pl, "TextWatermark", "TextWatermark", "");
		}
	}
}
