namespace TaskProcessor
{
	/// <summary>
	/// Section and entry names of options that a print command may carry to the task process in
	/// its additional INI (Printer.PrintFileParam.additionalIni).
	/// </summary>
	public static class TaskProcessorConfiguration
	{
		public const string SECTION__GENERAL = "General";
		/// <summary>An HTML page is printed only once it has loaded completely (scripts and images).</summary>
		public const string NAME__HTM_COMPLETE_LOAD = "HtmCompleteLoad";
	}
}
