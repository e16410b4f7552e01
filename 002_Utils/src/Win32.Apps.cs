using System.Diagnostics;

namespace Utils
{
	// The part of Win32 that Win32.cs leaves out and the programs call: the access-denied code and
	// opening a file with its program, written with .NET APIs.
	public static partial class Win32
	{
		public const int ERROR_ACCESS_DENIED = 5;

		/// <summary>
		/// Opens a document, folder or URL with the program the shell associates with it.
		/// </summary>
		public static bool ShellExecute(string path)
		{
			if (string.IsNullOrEmpty(path))
				return false;
			try
			{
				Process.Start(new ProcessStartInfo(path) { UseShellExecute = true });
				return true;
			}
			catch
			{
				return false;
			}
		}
	}
}
