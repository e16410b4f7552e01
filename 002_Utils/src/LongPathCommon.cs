using System;
using System.ComponentModel;
using System.IO;
using System.Runtime.InteropServices;

namespace Utils
{
	/// <summary>
	/// Helpers shared by LongPath, LongFile and LongDirectory: the \\?\ prefix that lets the wide
	/// Win32 file calls take paths past 260 characters, and the error they raise on failure.
	/// </summary>
	public static class LongPathCommon
	{
		/// <summary>
		/// "C:\a" gives "\\?\C:\a", "\\server\share" gives "\\?\UNC\server\share"; a path that
		/// already has the prefix is returned as it is.
		/// </summary>
		public static string AddBackslashBackslashQuestionMark(string path)
		{
			if (string.IsNullOrEmpty(path) || path.StartsWith(NativeMethods.LongPathPrefix))
				return path;
			if (path.StartsWith(@"\\"))
				return NativeMethods.LongPathPrefix + @"UNC\" + path.Substring(2);
			return NativeMethods.LongPathPrefix + path;
		}

		/// <summary>
		/// Undoes AddBackslashBackslashQuestionMark.
		/// </summary>
		public static string RemoveBackslashBackslashQuestionMark(string path)
		{
			if (string.IsNullOrEmpty(path) || !path.StartsWith(NativeMethods.LongPathPrefix))
				return path;
			if (path.StartsWith(NativeMethods.LongPathPrefix + @"UNC\"))
				return @"\\" + path.Substring(8);
			return path.Substring(NativeMethods.LongPathPrefix.Length);
		}

		public static void ThrowLastWin32Error()
		{
			int error = Marshal.GetLastWin32Error();
			switch (error)
			{
				case 2: // ERROR_FILE_NOT_FOUND
					throw new FileNotFoundException(new Win32Exception(error).Message);
				case 3: // ERROR_PATH_NOT_FOUND
					throw new DirectoryNotFoundException(new Win32Exception(error).Message);
				case 5: // ERROR_ACCESS_DENIED
					throw new UnauthorizedAccessException(new Win32Exception(error).Message);
				default:
					throw new IOException(new Win32Exception(error).Message, Marshal.GetHRForLastWin32Error());
			}
		}
	}

	public static class LongPathExtensions
	{
		public static string AddPrefix(this string path) => LongPathCommon.AddBackslashBackslashQuestionMark(path);

		public static string RemovePrefix(this string path) => LongPathCommon.RemoveBackslashBackslashQuestionMark(path);

		public static void ThrowLastWin32Error() => LongPathCommon.ThrowLastWin32Error();

		/// <summary>
		/// Joins two parts with one backslash, without the checks of Path.Combine (which refuses
		/// the "?" of a prefixed path on older frameworks).
		/// </summary>
		public static string Combine(string path1, string path2)
		{
			if (string.IsNullOrEmpty(path1))
				return path2;
			if (string.IsNullOrEmpty(path2))
				return path1;
			return path1.TrimEnd('\\') + @"\" + path2.TrimStart('\\');
		}
	}
}
