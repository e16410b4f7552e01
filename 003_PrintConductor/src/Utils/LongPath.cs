/*
 * Wraps System.IO.Path helpers for paths that may carry the long-path prefix. GetDirectoryName and
 * GetFullPath pass paths shorter than 260 characters to Path and handle longer ones with plain
 * string work. GetAllSubPaths splits a path into its folder segments without the drive.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;

namespace Utils
{
	public static class LongPath
	{
		public static readonly char DirectorySeparatorCharAlt = Path.AltDirectorySeparatorChar;

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string GetDirectoryName(string path)
		{
			try
			{
				// If Path.GetDirectoryName throws, control falls through to the manual split below
				// instead of propagating the exception.
				if (path.Length < 260)
					return System.IO.Path.GetDirectoryName(path); // do it the old fashioned way
			}
			catch { }

			path = path.Replace(NativeMethods.LongPathPrefix, @"\");
			// A path that ends in a backslash is taken as a directory already and returned as is.
			if (path.EndsWith(@"\"))
				return path;

			var parts = path.Split('\\');
			var file = "";
			// Keeps every segment but the last, each followed by a backslash, then trims the
			// trailing one: D:\a\b\f.txt gives D:\a\b.
			for (int i = 0; i < parts.Length - 1; i++)
				file += parts[i] + @"\";

			return file.TrimEnd('\\');
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string GetFullPath(string path)
		{
			// Longer paths come back unchanged and are not resolved against the current directory.
			if (path.Length < 260)
				return Path.GetFullPath(path);

			return path;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string GetExtension(string path) => Path.GetExtension(path);

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string GetFileName(string path) => Path.GetFileName(path);

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string GetFileNameWithoutExtension(string path) => Path.GetFileNameWithoutExtension(path);

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string GetTempPath() => Path.GetTempPath();

		/// <summary>
		/// These Combine overloads and the single-line helpers around them pass straight to
		/// System.IO.Path with no length check.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string Combine(string path1, string path2, string path3) => Path.Combine(path1, path2, path3);

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string Combine(string path1, string path2) => Path.Combine(path1, path2);

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string Combine(string path1, string path2, string path3, string path4) => Path.Combine(path1, path2, path3, path4);

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string Combine(params string[] paths) => Path.Combine(paths);

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool IsPathRooted(string path) => Path.IsPathRooted(path);


		[MethodImpl(MethodImplOptions.NoInlining)]
		public static String[] GetAllSubPaths(string path)
		{
			path = path.RemovePrefix().TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar).Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar);
			// Only a leading C: is stripped here; other drive letters are dropped below when the
			// first segment holds a colon, so D:\a\b gives a, b.
			if (path.StartsWith("C:"))
				path = path.Substring(2);

			var parts = path.Split('\\');

			// remove colon from first element:
			if (!parts.IsNullOrEmpty() && parts[0].Contains(':'))
				return parts.Skip(1).ToArray();
			return parts;
		}

	}
}
