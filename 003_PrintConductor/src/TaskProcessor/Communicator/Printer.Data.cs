using System.Collections.Generic;
using Utils;

namespace TaskProcessor.Communicator
{
	partial class Printer
	{
		/// <summary>Section of a conversion result that lists the files it produced.</summary>
		internal const string PRINT_CONDUCTOR_SECTION = "PRINT_CONDUCTOR_SECTION";

		/// <summary>Processes that the task process ends after printing a file (by name, by part of the command line), and how long it waits first.</summary>
		internal List<string> killProcessNames;
		internal List<string> killProcessCmdLines;
		internal uint killProcessTimeout;

		/// <summary>The job options that SinglePrintJob reads: attachments, collation, copies and cover pages.</summary>
		internal TpData tpData = new TpData();

		internal class TpData
		{
			public PrintAttachments printAttachments = PrintAttachments.Ignore;
			public CollationMode collationMode = CollationMode.ByDocuments;
			public int numCopies = 1;
			public CoverPageMode coverPageMode = CoverPageMode.OneCoverForAllCopies;
			public Paper.PD coverPageMargins = new Paper.PD();
		}
	}
}
