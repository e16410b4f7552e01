using Utils;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// The printer's page range and source tray settings. The tray in effect for a print
	/// (lastUsedPrintRange) is the user's sourceTray unless a Prepare call of Printer switches it
	/// to the auto, current or specified tray; persons is the number of recipients of a job.
	/// </summary>
	public class PrintRange
	{
		readonly Printer printer;

		internal bool allPages = true;
		internal string pageRange = "";
		internal int persons = 1;
		internal SourceTrayId sourceTray = SourceTrayId.AsInPrinter;
		internal SourceTrayId lastUsedPrintRange = SourceTrayId.AsInPrinter;
		internal SourceTrayId sourceTrayAuto = SourceTrayId.PageSizeBased;
		internal SourceTrayId sourceTrayCurrent = SourceTrayId.AsInPrinter;
		internal SourceTrayId sourceTraySpecified = SourceTrayId.AsInDocument;

		public PrintRange(Printer printer)
		{
			this.printer = printer;
		}

		/// <summary>
		/// A missing key keeps the value held now, so loading a partial snapshot changes only the
		/// entries it holds.
		/// </summary>
		public void Load(IniFile ini, string section)
		{
			allPages = ini.GetBool(section, Tags.AllPagesX, allPages);
			pageRange = ini.GetString(section, Tags.PageRangeX, pageRange);
			persons = ini.GetInt(section, Tags.persons, persons);
			sourceTray = (SourceTrayId)ini.GetInt(section, Tags.sourceTray, (int)sourceTray);
			lastUsedPrintRange = (SourceTrayId)ini.GetInt(section, Tags.lastUsedPrintRange, (int)sourceTray);
		}

		/// <summary>
		/// The tray settings are written only when the printer's settings are to be remembered;
		/// otherwise the printer's own tray applies.
		/// </summary>
		public void SavePrintSetting(IniFile ini, string section, bool rememberPrinterNameAndSettings)
		{
			ini.SetBool(section, Tags.AllPagesX, allPages);
			ini.SetString(section, Tags.PageRangeX, pageRange);
			ini.SetInt(section, Tags.persons, persons);
			if (rememberPrinterNameAndSettings)
			{
				ini.SetInt(section, Tags.sourceTray, (int)sourceTray);
				ini.SetInt(section, Tags.lastUsedPrintRange, (int)lastUsedPrintRange);
			}
		}
	}
}
