/*
 * Temporarily switches the shared PrintRange to a page-range and tray setup for one kind of run,
 * and lets the caller put the earlier state back. Each Prepare method first snapshots the full
 * print settings into a fresh IniFile. It copies only the AllPagesX, PageRangeX and sourceTray
 * entries into a scratch IniFile, writes a tray value under lastUsedPrintRange, and loads that
 * scratch into PrintRange. The returned snapshot is what RestorePrintRangeSetting reloads. Printer
 * names can also be listed from XML files beside the executing assembly.
 */
using System;
using System.Reflection;
using Utils;

namespace TaskProcessor.Communicator
{
	partial class Printer
	{
		internal IniFile PreparePrintRangeSetting_auto()
		{
			var preparePrintRangeSetting = new IniFile();
			SavePrintSetting(preparePrintRangeSetting, Tags.Command_Using_in_PrintFile);

			var tmpIni = new IniFile();
			tmpIni.CopyEntryFrom(preparePrintRangeSetting, Tags.Command_Using_in_PrintFile, Tags.AllPagesX);
			tmpIni.CopyEntryFrom(preparePrintRangeSetting, Tags.Command_Using_in_PrintFile, Tags.PageRangeX);
			tmpIni.CopyEntryFrom(preparePrintRangeSetting, Tags.Command_Using_in_PrintFile, Tags.sourceTray);

			// When the auto tray is AsInDocument, the document's own tray (PrintRange.sourceTray)
			// is stored instead; either way the value goes in as an int.
			if (PrintRange.sourceTrayAuto == SourceTrayId.AsInDocument)
				tmpIni.SetInt(Tags.Command_Using_in_PrintFile, Tags.lastUsedPrintRange, (int)PrintRange.sourceTray);
			else
				tmpIni.SetInt(Tags.Command_Using_in_PrintFile, Tags.lastUsedPrintRange, (int)PrintRange.sourceTrayAuto);

			// Only the auto variant sets persons to 1; the current and specified variants write no
			// persons entry.
			tmpIni.SetInt(Tags.Command_Using_in_PrintFile, Tags.persons, 1);

			LoadPrintSetting(tmpIni, Tags.Command_Using_in_PrintFile);
			// The snapshot taken before the override is returned, not tmpIni, so
			// RestorePrintRangeSetting brings back the earlier settings.
			return preparePrintRangeSetting;
		}

		internal IniFile PreparePrintRangeSetting_current()
		{
			var preparePrintRangeSetting = new IniFile();
			SavePrintSetting(preparePrintRangeSetting, Tags.Command_Using_in_PrintFile);
			var tmpIni = new IniFile();
			tmpIni.CopyEntryFrom(preparePrintRangeSetting, Tags.Command_Using_in_PrintFile, Tags.AllPagesX);
			tmpIni.CopyEntryFrom(preparePrintRangeSetting, Tags.Command_Using_in_PrintFile, Tags.PageRangeX);
			tmpIni.CopyEntryFrom(preparePrintRangeSetting, Tags.Command_Using_in_PrintFile, Tags.sourceTray);

			if (PrintRange.sourceTrayCurrent == SourceTrayId.AsInDocument)
				tmpIni.SetInt(Tags.Command_Using_in_PrintFile, Tags.lastUsedPrintRange, (int)PrintRange.sourceTray);
			else
				tmpIni.SetInt(Tags.Command_Using_in_PrintFile, Tags.lastUsedPrintRange, (int)PrintRange.sourceTrayCurrent);

			LoadPrintSetting(tmpIni, Tags.Command_Using_in_PrintFile);
			return preparePrintRangeSetting;
		}

		internal IniFile PreparePrintRangeSetting_specified()
		{
			var preparePrintRangeSetting = new IniFile();
			SavePrintSetting(preparePrintRangeSetting, Tags.Command_Using_in_PrintFile);
			var tmpIni = new IniFile();
			tmpIni.CopyEntryFrom(preparePrintRangeSetting, Tags.Command_Using_in_PrintFile, Tags.AllPagesX);
			tmpIni.CopyEntryFrom(preparePrintRangeSetting, Tags.Command_Using_in_PrintFile, Tags.PageRangeX);
			tmpIni.CopyEntryFrom(preparePrintRangeSetting, Tags.Command_Using_in_PrintFile, Tags.sourceTray);

			if (PrintRange.sourceTraySpecified == SourceTrayId.AsInDocument)
				tmpIni.SetInt(Tags.Command_Using_in_PrintFile, Tags.lastUsedPrintRange, (int)PrintRange.sourceTray);
			else
				tmpIni.SetInt(Tags.Command_Using_in_PrintFile, Tags.lastUsedPrintRange, (int)PrintRange.sourceTraySpecified);

			LoadPrintSetting(tmpIni, Tags.Command_Using_in_PrintFile);
			return preparePrintRangeSetting;
		}

		internal void RestorePrintRangeSetting(IniFile preparePrintRangeSetting)
		{
			LoadPrintSetting(preparePrintRangeSetting, Tags.Command_Using_in_PrintFile);
		}

		internal string[] GetPrintersNamesFromProgramDir()
		{
			try
			{
				// Only the top level of Config\PrinterDialique is searched; each file's name
				// without .xml, first letter capitalized, becomes an entry, e.g. office.xml gives
				// "Office".
				var files = LongDirectory.GetFiles(LongPath.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + @"\Config\PrinterDialique", "*.xml", System.IO.SearchOption.TopDirectoryOnly);
				for (int i = 0; i < files.Length; i++)
					files[i] = LongPath.GetFileNameWithoutExtension(files[i]).CapitalizeFirstLetter();

				return files;
			}
			catch
			{
			}
			// Any exception, such as a missing folder, gives null rather than an empty array.
			return null;
		}

		/// <summary>
		/// Optional in/out data for PrintFile: additionalIni is merged into the command, and
		/// printedFiles is created on first use and receives (path, type, color) per printed file.
		/// </summary>
		public class PrintFileParam
		{
			public IniFile additionalIni;
			public System.Collections.Generic.List<Tuple<string, FileType, int>> printedFiles;
		}
	}
}
