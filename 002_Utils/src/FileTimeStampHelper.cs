namespace Utils
{
	/// <summary>
	/// Time stamps put into file names (the "time" macros): no ':' (not allowed in Windows file
	/// names), the same form the app uses for its reports and exports.
	/// </summary>
	public static class FileTimeStampHelper
	{
		public const string DefaultStampFormat = "yyyy-MM-dd HH-mm-ss";
	}
}
