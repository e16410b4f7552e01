namespace Utils
{
	/// <summary>
	/// Holder of the logger's hidden strings (SR.*). Nothing is decoded: each member returns its
	/// own name as a stable token, so that writer and reader agree.
	/// </summary>
	internal static class SR
	{
		internal static string DbgAttrId => nameof(DbgAttrId);
		internal static string DefaultLogExtension => nameof(DefaultLogExtension);
		internal static string DefaultLogFilenamePrefix => nameof(DefaultLogFilenamePrefix);
		internal static string DefaultLogSep => nameof(DefaultLogSep);
		internal static string DtsAttrId => nameof(DtsAttrId);
		internal static string ErrAttrId => nameof(ErrAttrId);
		internal static string ExternLogErrorAttrId => nameof(ExternLogErrorAttrId);
		internal static string ExternLogOkAttrId => nameof(ExternLogOkAttrId);
		internal static string FtlAttrId => nameof(FtlAttrId);
		internal static string InfAttrId => nameof(InfAttrId);
		internal static string IsoDtFormat => nameof(IsoDtFormat);
		internal static string LogHeaderIsoStartup => nameof(LogHeaderIsoStartup);
		internal static string LogHeaderLifetime => nameof(LogHeaderLifetime);
		internal static string LogHeaderOSinfo => nameof(LogHeaderOSinfo);
		internal static string LogHeaderRAM => nameof(LogHeaderRAM);
		internal static string LogHeaderRunIsoTimeFormat => nameof(LogHeaderRunIsoTimeFormat);
		internal static string LogHeaderRunningOnHost => nameof(LogHeaderRunningOnHost);
		internal static string LogHeaderTitle => nameof(LogHeaderTitle);
		internal static string LogHeaderUsername => nameof(LogHeaderUsername);
		internal static string LogHeaderVersion => nameof(LogHeaderVersion);
		internal static string LogHeaderVirtualMemory => nameof(LogHeaderVirtualMemory);
		internal static string LogHeaderWindowsUptime => nameof(LogHeaderWindowsUptime);
		internal static string LogOverflow => nameof(LogOverflow);
		internal static string NameDtFormat => nameof(NameDtFormat);
		internal static string OkeAttrId => nameof(OkeAttrId);
		internal static string WrnAttrId => nameof(WrnAttrId);
		internal static string x64 => nameof(x64);
		internal static string x86 => nameof(x86);
	}
}
