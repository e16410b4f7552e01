using System;
using System.Collections.Generic;
using System.Drawing.Printing;
using Utils;
using Utils.Controls;
using Utils.Localization;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// The print settings of the printer the app prints to (Printer.settings): the printer's name and
	/// DEVMODE, copies, collation, duplex, orientation, tray, paper size, colour, single-job mode and
	/// cover-sheet copies. They live in the app's printer section, where the install-time defaults
	/// write the printer under DefaultPrinter and its DEVMODE under DefaultPrinterConfigOverride.
	/// </summary>
	public class PrintSettings
	{
		internal static class Keys
		{
			internal const string PrinterName = "DefaultPrinter";
			internal const string DevMode = "DefaultPrinterConfigOverride";
			internal const string Copies = "Copies";
			internal const string Collate = "Collate";
			internal const string DuplexMode = "DuplexMode";
			internal const string PageOrientation = "PageOrientation";
			internal const string SourceTrayID = "SourceTrayID";
			internal const string PaperSizeID = "PaperSizeID";
			internal const string ColorMode = "ColorMode";
			internal const string SingleJob = "SingleJob";
			internal const string CoverSheetCopies = "CoverSheetCopies";
		}

		public int copies = 1;
		public CollationMode collMode = CollationMode.ByDocuments;
		public DuplexMode duplexMode = DuplexMode.AsInPrinter;
		public PageOrientation pageOrientation = PageOrientation.AsInDocument;
		public SourceTrayId sourceTrayID = SourceTrayId.PageSizeBased;
		public PaperSizeId paperSizeID = PaperSizeId.AsInPrinter;
		public PrinterColorMode printerColorMode = PrinterColorMode.AsInPrinter;
		/// <summary>All files of a run go to the printer as one job (SinglePrintJob).</summary>
		public bool singleJob;
		/// <summary>0: one cover sheet for all copies of a file; otherwise one for each copy.</summary>
		public int CoverSheetCopies;

		/// <summary>The section of the last Load or Save; CreateUIFromIni reads the same one.</summary>
		string section = "Printer";
		string printerName = "";
		byte[] devMode;
		PrinterSettings printerDevice;
		Dictionary<int, string> sourceTrays;
		Dictionary<int, string> paperSizes;

		/// <summary>
		/// Another printer drops the DEVMODE and the tray and paper tables of the old one; its raw
		/// tray id falls back to the choice by page size, and its raw paper size to the printer's
		/// own unless the new printer has the same one. The generic (negative) ids stay.
		/// </summary>
		public string PrinterName
		{
			get { return printerName; }
			set
			{
				value = value ?? "";
				if (value == printerName)
					return;
				printerName = value;
				devMode = null;
				printerDevice = null;
				sourceTrays = null;
				paperSizes = null;
				if (sourceTrayID > 0)
					sourceTrayID = SourceTrayId.PageSizeBased;
				if (paperSizeID > 0 && !GetPaperSizes().ContainsKey((int)paperSizeID))
					paperSizeID = PaperSizeId.AsInPrinter;
			}
		}

		/// <summary>The printer's settings as the system holds them (the default printer when no name is set).</summary>
		public PrinterSettings PrinterDevice
		{
			get
			{
				if (printerDevice == null)
				{
					printerDevice = new PrinterSettings();
					if (!printerName.IsNullOrEmpty())
						printerDevice.PrinterName = printerName;
				}
				return printerDevice;
			}
		}

		/// <summary>The DEVMODE chosen for the printer (its properties dialog), or null for the printer's defaults.</summary>
		public byte[] GetDevMode()
		{
			return devMode;
		}

		public void SetDevMode(byte[] devMode)
		{
			this.devMode = devMode;
		}

		/// <summary>
		/// The trays to choose from: the generic choices (negative ids) and the printer's paper
		/// sources by raw kind. When the printer can't be asked, only the generic choices are
		/// listed, and the printer is asked again next time.
		/// </summary>
		public Dictionary<int, string> GetSourceTrays()
		{
			if (sourceTrays != null)
				return sourceTrays;
			var trays = new Dictionary<int, string>();
			foreach (var id in LocalizedEnums.NamesOf<SourceTrayId>(LocalizedEnums.GetNameOf_SourceTrayId))
				trays[id.Item2] = id.Item1;
			try
			{
				foreach (PaperSource ps in PrinterDevice.PaperSources)
					trays[ps.RawKind] = ps.SourceName;
				sourceTrays = trays;
			}
			catch { }
			return trays;
		}

		/// <summary>The paper sizes to choose from, built like GetSourceTrays.</summary>
		public Dictionary<int, string> GetPaperSizes()
		{
			if (paperSizes != null)
				return paperSizes;
			var sizes = new Dictionary<int, string>();
			foreach (var id in LocalizedEnums.NamesOf<PaperSizeId>(LocalizedEnums.GetNameOf_PaperSizeId))
				sizes[id.Item2] = id.Item1;
			try
			{
				foreach (PaperSize ps in PrinterDevice.PaperSizes)
					sizes[ps.RawKind] = ps.PaperName;
				paperSizes = sizes;
			}
			catch { }
			return sizes;
		}

		/// <summary>
		/// A missing entry keeps the value held now. The printer's name is read first, so a name
		/// change doesn't undo the tray, paper size and DEVMODE read after it.
		/// </summary>
		public void Load(IniFile ini, string section)
		{
			this.section = section;
			PrinterName = ini.GetString(section, Keys.PrinterName, printerName);
			devMode = ini.GetBlob(section, Keys.DevMode) ?? devMode;
			copies = ini.GetInt(section, Keys.Copies, copies);
			collMode = (CollationMode)ini.GetInt(section, Keys.Collate, (int)collMode);
			duplexMode = (DuplexMode)ini.GetInt(section, Keys.DuplexMode, (int)duplexMode);
			pageOrientation = (PageOrientation)ini.GetInt(section, Keys.PageOrientation, (int)pageOrientation);
			sourceTrayID = (SourceTrayId)ini.GetInt(section, Keys.SourceTrayID, (int)sourceTrayID);
			paperSizeID = (PaperSizeId)ini.GetInt(section, Keys.PaperSizeID, (int)paperSizeID);
			printerColorMode = (PrinterColorMode)ini.GetInt(section, Keys.ColorMode, (int)printerColorMode);
			singleJob = ini.GetBool(section, Keys.SingleJob, singleJob);
			CoverSheetCopies = ini.GetInt(section, Keys.CoverSheetCopies, CoverSheetCopies);
		}

		/// <summary>The DEVMODE is written only when one is chosen.</summary>
		public void Save(IniFile ini, string section)
		{
			this.section = section;
			ini.SetString(section, Keys.PrinterName, printerName);
			if (devMode != null)
				ini.SetBlob(section, Keys.DevMode, devMode);
			ini.SetInt(section, Keys.Copies, copies);
			ini.SetInt(section, Keys.Collate, (int)collMode);
			ini.SetInt(section, Keys.DuplexMode, (int)duplexMode);
			ini.SetInt(section, Keys.PageOrientation, (int)pageOrientation);
			ini.SetInt(section, Keys.SourceTrayID, (int)sourceTrayID);
			ini.SetInt(section, Keys.PaperSizeID, (int)paperSizeID);
			ini.SetInt(section, Keys.ColorMode, (int)printerColorMode);
			ini.SetBool(section, Keys.SingleJob, singleJob);
			ini.SetInt(section, Keys.CoverSheetCopies, CoverSheetCopies);
		}

		/// <summary>
		/// The settings editor's rows for the same entries, each with the default that a missing
		/// entry takes.
		/// </summary>
		public void CreateUIFromIni(PropertyItemList list, in IniFile from)
		{
			list.AddString(null, section, Keys.PrinterName, T._("Printer"), from.GetString(section, Keys.PrinterName, ""));
			list.AddLongUpDown(null, section, Keys.Copies, T._("Copies"), from.GetInt(section, Keys.Copies, 1), 1L, 1L, int.MaxValue, 1L);
			list.AddListBox(null, section, Keys.Collate, T._("Collate"), from.GetInt(section, Keys.Collate, (int)CollationMode.ByDocuments), (int)CollationMode.ByDocuments, LocalizedEnums.NamesOf<CollationMode>(LocalizedEnums.GetNameOf_CollationMode));
			list.AddListBox(null, section, Keys.DuplexMode, T._("Duplex"), from.GetInt(section, Keys.DuplexMode, (int)DuplexMode.AsInPrinter), (int)DuplexMode.AsInPrinter, LocalizedEnums.NamesOf<DuplexMode>(LocalizedEnums.GetNameOf_DuplexMode));
			list.AddListBox(null, section, Keys.PageOrientation, T._("Orientation"), from.GetInt(section, Keys.PageOrientation, (int)PageOrientation.AsInDocument), (int)PageOrientation.AsInDocument, LocalizedEnums.NamesOf<PageOrientation>(LocalizedEnums.GetNameOf_PageOrientation));
			list.AddListBox(null, section, Keys.SourceTrayID, T._("Source tray"), from.GetInt(section, Keys.SourceTrayID, (int)SourceTrayId.PageSizeBased), (int)SourceTrayId.PageSizeBased, Tp_DataStructExtender.ToTupleList(GetSourceTrays(), null));
			list.AddListBox(null, section, Keys.PaperSizeID, T._("Paper size"), from.GetInt(section, Keys.PaperSizeID, (int)PaperSizeId.AsInPrinter), (int)PaperSizeId.AsInPrinter, Tp_DataStructExtender.ToTupleList(GetPaperSizes(), null));
			list.AddListBox(null, section, Keys.ColorMode, T._("Color"), from.GetInt(section, Keys.ColorMode, (int)PrinterColorMode.AsInPrinter), (int)PrinterColorMode.AsInPrinter, LocalizedEnums.NamesOf<PrinterColorMode>(LocalizedEnums.GetNameOf_PrinterColorMode));
			list.AddBool(null, section, Keys.SingleJob, T._("Print all files as one job"), from.GetBool(section, Keys.SingleJob, false));
			list.AddInt(null, section, Keys.CoverSheetCopies, T._("Cover sheets: 0 - one for all copies, otherwise one for each copy"), from.GetInt(section, Keys.CoverSheetCopies, 0));
		}
	}
}
