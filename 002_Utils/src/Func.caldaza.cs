namespace Utils
{
	public static partial class Func
	{
		/// <summary>
		/// A return code for logs and messages: its name and hex value, e.g. "rc_FileNotFound
		/// (0x46696E66)"; a value no member has shows as the number.
		/// </summary>
		public static string GetErrorCodeString(ERetcode rc)
		{
			return string.Format("{0} (0x{1:X8})", rc, (uint)rc);
		}
	}
}
