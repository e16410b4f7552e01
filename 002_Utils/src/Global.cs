using System;
using System.Reflection;

namespace Utils
{
	/// <summary>
	/// Facts about the running program, read from its (entry) assembly, and shared separators.
	/// </summary>
	public static class Global
	{
		public struct AppVersion
		{
			public int major;
			public int minor;
		}

		private static readonly Assembly app = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();

		public static readonly string thisAppName =
			(Attribute.GetCustomAttribute(app, typeof(AssemblyProductAttribute)) as AssemblyProductAttribute)?.Product
			?? app.GetName().Name;

		public static readonly string companyName =
			(Attribute.GetCustomAttribute(app, typeof(AssemblyCompanyAttribute)) as AssemblyCompanyAttribute)?.Company ?? "";

		public static readonly AppVersion thisAppVersion = new AppVersion
		{
			major = app.GetName().Version.Major,
			minor = app.GetName().Version.Minor,
		};

		/// <summary>
		/// Separator of the extensions in AppsInfo.AppItemInfo.exts ("doc;docx").
		/// </summary>
		public const string filesFilter_splitter = ";";
	}
}
