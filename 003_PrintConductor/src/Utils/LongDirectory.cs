using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.IO;

namespace Utils
{
	/// <summary>
	/// Folder helpers that fall back to prefixed Win32 calls once a path reaches 260 characters, so
	/// that the .NET limit on path length is bypassed.
	/// </summary>
	public class LongDirectory
	{
		private const uint FileAttributeDirectory = 0x10;

		#region Public Methods

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void CreateDirectory(string path)
		{
			// Paths under 260 characters go to Directory.CreateDirectory, which already creates
			// any missing parents.
			if (path.Length < 260)	// windows SHOULD support paths this short...
				Directory.CreateDirectory(path); // do it the old fashioned way
			else
			{
				// SplitPath yields every ancestor in turn, from the shallowest to the full path.
				// Each missing one is created in that order, because CreateDirectoryW will not
				// create parents.
				foreach (var directory in SplitPath(path.AddPrefix()))
					if (!DirectoryExists(directory))
						if (!NativeMethods.CreateDirectoryW(directory, IntPtr.Zero))
							LongPathExtensions.ThrowLastWin32Error();
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Delete(string path)
		{
			Delete(path, false);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Delete(string path, bool recursive)
		{
			// Recursive deletes always take the native route, even for short paths, so that long
			// paths found inside the tree are handled too.
			if (path.Length < 260 && !recursive)
				Directory.Delete(path, false); // do it the old fashioned way
			else
			{
				if (!recursive)
				{
					if (!NativeMethods.RemoveDirectoryW(path.AddPrefix()))
						LongPathExtensions.ThrowLastWin32Error();
				}
				else
				{
					DeleteWorker(new string[] { path.AddPrefix() });

				}
			}
		}

		// Can be used to remove a directory-tree with help of recursion
		[MethodImpl(MethodImplOptions.NoInlining)]
		static void DeleteWorker(string[] directories)
		{
			// Files are removed first, then subfolders by recursion, and the folder itself last.
			// RemoveDirectoryW fails on a folder that is not empty.
			foreach (string directory in directories)
			{
				foreach (string file in GetFiles(directory))
				{
					LongFile.Delete(file);
				}

				// This reuses the parameter for the child list, but the foreach keeps iterating
				// over the array it started with.
				directories = GetDirectories(directory, null, System.IO.SearchOption.TopDirectoryOnly);
				DeleteWorker(directories); // Recursion, if required

				if (!NativeMethods.RemoveDirectoryW(directory.AddPrefix()))
					LongPathExtensions.ThrowLastWin32Error();
			}
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool Exists(string path)
		{
			if (path.Length < 260) // windows SHOULD support paths this short...
				return Directory.Exists(path);
			else
				return DirectoryExists(path.AddPrefix());
		}

		/// <summary>
		/// File or directory attributes are identical for files and directories
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static bool DirectoryExists(string path)
		{
			var attr = NativeMethods.GetFileAttributesW(path);
			// The value 0xFFFFFFFF is INVALID_FILE_ATTRIBUTES and means the path does not exist. A
			// file that exists but lacks the directory bit also gives false.
			return attr != unchecked((uint)-1) && (attr & FileAttributeDirectory) == FileAttributeDirectory;
		}

		/// <summary>
		/// Returns the names of subdirectories (including their paths) in the specified directory. 
		/// Example SearchPattern: *.* or *
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string[] GetDirectories(string path)
		{
			return GetDirectories(path, null, System.IO.SearchOption.TopDirectoryOnly);
		}

		/// <summary>
		/// Returns the names of subdirectories (including their paths) in the specified directory. 
		/// Example SearchPattern: *.* or *
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string[] GetDirectories(string path, string searchPattern)
		{
			return GetDirectories(path, searchPattern, System.IO.SearchOption.TopDirectoryOnly);
		}

		/// <summary>
		/// Returns the names of subdirectories (including their paths), filtered by the given searchPattern and the option to search all subdirectories or only the top directory. 
		/// Example SearchPattern: *.* or *
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string[] GetDirectories(string path, string searchPattern, System.IO.SearchOption searchOption)
		{
			// A null pattern matches everything.
			searchPattern = searchPattern ?? "*";
			var dirs = new List<string>();
			InternalGetDirectories(path, searchPattern, searchOption, ref dirs);

			return dirs.ToArray();
		}

		/// <summary>
		/// Worker function
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		private static void InternalGetDirectories(string path, string searchPattern, System.IO.SearchOption searchOption, ref List<string> dirs)
		{
			// Only the top level is filtered by the pattern. With AllDirectories, the recursion
			// applies the same pattern again inside every matched subfolder.
			IntPtr handle = NativeMethods.FindFirstFileW(Path.Combine(path.AddPrefix(), searchPattern), out var data);

			try
			{
				if (handle != new IntPtr(-1))
				{
					do
					{
						// The "." and ".." entries are skipped so that they are not returned or
						// recursed into forever.
						if ((data.dwFileAttributes & FileAttributes.Directory) != 0)
							if (data.cFileName != "." && data.cFileName != "..")
							{
								string subDir = Path.Combine(path, data.cFileName);
								dirs.Add(subDir.RemovePrefix());

								if (searchOption == System.IO.SearchOption.AllDirectories)
									InternalGetDirectories(subDir, searchPattern, searchOption, ref dirs); // Recursion
							}
					} while (NativeMethods.FindNextFileW(handle, out data));

					// The handle is closed here on the normal path and in the catch if anything
					// throws. There is no finally block, so both paths must close it.
					NativeMethods.FindClose(handle);
				}
				else
				{
					// A failed FindFirstFileW throws here, even when it only means "no match".
					// Callers that probe patterns must catch this.
					LongPathExtensions.ThrowLastWin32Error();
				}
			}
			catch (Exception)
			{
				NativeMethods.FindClose(handle);
				throw;
			}
		}

		/// <summary>
		/// Returns the names of files in the specified directory. 
		/// Example SearchPattern: *.* or *
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string[] GetFiles(string path)
		{
			return GetFiles(path, null, System.IO.SearchOption.TopDirectoryOnly);
		}

		/// <summary>
		/// Returns the names of files in the specified directory. 
		/// Example SearchPattern: *.* or *
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string[] GetFiles(string path, string searchPattern)
		{
			return GetFiles(path, searchPattern, System.IO.SearchOption.TopDirectoryOnly);
		}

		/// <summary>
		/// Returns the names of files (including their paths) that match the specified search pattern, using a value to determine whether to search subdirectories. 
		/// Example SearchPattern: *.* or *
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static string[] GetFiles(string path, string searchPattern, System.IO.SearchOption searchOption)
		{
			var files = new List<string>();
			InternalGetFiles(path, searchPattern, searchOption, files);

			return files.ToArray();
		}

		/// <summary>
		/// Worker function
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void InternalGetFiles(string path, string searchPattern, System.IO.SearchOption searchOption, List<string> files)
		{
			searchPattern = searchPattern ?? "*";
			// The root folder is always searched first. With AllDirectories every subfolder is
			// added, found with "*" rather than the file pattern.
			var dirs = new List<string> { path };

			if (searchOption == System.IO.SearchOption.AllDirectories)
				dirs.AddRange(GetDirectories(path, null, System.IO.SearchOption.AllDirectories));

			foreach (var dir in dirs)
			{
				IntPtr handle = NativeMethods.FindFirstFileW(Path.Combine(dir.AddPrefix(), searchPattern), out var data);

				try
				{
					// Unlike the folder search, a failed FindFirstFileW here is silently skipped,
					// so a folder with no matches adds nothing.
					if (handle != new IntPtr(-1))
					{
						do
						{
							if ((data.dwFileAttributes & FileAttributes.Directory) == 0)
							{
								var filePath = Path.Combine(dir, data.cFileName);
								files.Add(filePath.RemovePrefix());
							}
						} while (NativeMethods.FindNextFileW(handle, out data));

						NativeMethods.FindClose(handle);
					}
				}
				catch (Exception)
				{
					NativeMethods.FindClose(handle);
					throw;
				}
			}
		}


		/// <summary>
		/// Returns the names of files (including their paths) that match the specified search pattern, using a value to determine whether to search subdirectories. 
		/// Example SearchPattern: *.* or *
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static List<string> GetFiles(string path, string searchPattern, System.IO.SearchOption searchOption, Func<string, bool> OnSubfolder, Func<string, bool> OnFile)
		{
			searchPattern = searchPattern ?? "*";
			List<string> files = new List<string>();
			var dirs = new List<string> { path };

			if (searchOption == System.IO.SearchOption.AllDirectories)
			{
				foreach (var subDir in GetDirectories(path, null, System.IO.SearchOption.AllDirectories))
				{
					// A subfolder rejected by OnSubfolder only drops its own files. Its
					// descendants were already listed, so they are still searched.
					if (OnSubfolder == null || OnSubfolder(subDir))
						dirs.Add(subDir);
				}
			}

			foreach (var dir in dirs)
			{
				IntPtr handle = NativeMethods.FindFirstFileW(Path.Combine(dir.AddPrefix(), searchPattern), out var data);

				try
				{
					if (handle != new IntPtr(-1))
					{
						do
						{
							if ((data.dwFileAttributes & FileAttributes.Directory) == 0)
							{
								var filePath = Path.Combine(dir, data.cFileName);
								// OnFile sees the combined path before any prefix is removed.
								if (OnFile == null || OnFile(filePath))
									files.Add(filePath.RemovePrefix());
							}
						} while (NativeMethods.FindNextFileW(handle, out data));

						NativeMethods.FindClose(handle);
					}
				}
				catch (Exception)
				{
					NativeMethods.FindClose(handle);
					throw;
				}
			}

			return files;
		}

		/// <summary>
		/// Searches for directories using a search path which may contain wildcards. 
		/// </summary>
		/// <param name="path">Search path which supports wildcards</param>
		/// <param name="hasWildcards">Does the specified path contain any wildcard?</param>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static List<string> GetWildcardDirectories(string path, string searchPattern, System.IO.SearchOption searchOption, out bool hasWildcards)
		{
			hasWildcards = false;
			// The path is normalised to backslashes with no trailing separator before it is split
			// into segments.
			path = path.RemovePrefix().TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar).Replace(System.IO.Path.AltDirectorySeparatorChar, System.IO.Path.DirectorySeparatorChar);
			var parts = path.Split(System.IO.Path.DirectorySeparatorChar);

			string searchPath = null;
			char[] wildCards = new char[] { '*', '?' };
			int i = 0;
			for (; i < parts.Length; i++)
			{
				if (parts[i].IndexOfAny(wildCards) != -1)
				{
					// A wildcard in the first segment, the drive, is rejected because there would
					// be no fixed root to search from.
					if (i == 0)
						throw new ArgumentException("Wildcards in first parameter are not allowed!");
					// The fixed prefix runs up to the first segment holding a wildcard. For
					// example, C:\a\b*\c gives "C:\a", and matching resumes at segment 2.
					searchPath = string.Join(@"\", parts, 0, i);
					if (i == 1)
						searchPath += @"\";
					break;
				}
			}

			var dirs = new List<string>();
			if (searchPath == null)  // no wildcards, only search inside the current root
			{
				InternalGetDirectories(path, searchPattern, searchOption, ref dirs);
			}
			else
			{
				hasWildcards = true;
				// Index i points at the first wildcard segment, which is the level where matching
				// starts.
				GetWildcardDirectorySearchRecursive(searchPath, i, ref parts, ref dirs);
			}

			return dirs;
		}

		/// <summary>
		/// Searches for files using a search path which may contain wildcards. 
		/// </summary>
		/// <param name="path">Search path which supports wildcards</param>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static List<string> GetWildcardFiles(string path, string searchPattern, System.IO.SearchOption searchOption)
		{
			List<string> files = new List<string>();
			// Only the folders are expanded here. The file pattern and search option are applied
			// to each matched folder afterwards.
			var foldersWithWildcards = GetWildcardDirectories(path, "*", System.IO.SearchOption.TopDirectoryOnly, out bool hasWildcards);

			// We should also make direct files searches (in case the directories directly ended with a wildcard and thus no files were returned) 
			if (!hasWildcards)
				foldersWithWildcards = new List<string> { path };

			foreach (var folder in foldersWithWildcards)
			{
				InternalGetFiles(folder, searchPattern, searchOption, files);
			}

			return files;
		}

		// Search for each foldername as the wildcard parts permit
		[MethodImpl(MethodImplOptions.NoInlining)]
		static void GetWildcardDirectorySearchRecursive(string searchPath, int level, ref string[] parts, ref List<string> dirs)
		{
			var subdirs = new List<string>();
			try
			{
				// Each level is matched against the segment with the same index. A lookup error
				// counts as no match, which ends that branch.
				InternalGetDirectories(searchPath, parts[level], System.IO.SearchOption.TopDirectoryOnly, ref subdirs);
			}
			catch { }

			// no match, thus end
			if (subdirs.IsEmpty())
				return;

			// A folder is reported only when every remaining segment has been matched.
			if (level == parts.Length - 1) // end reached
			{
				dirs.AddRange(subdirs); // results found
				return;
			}
			else
			{
				level++; // next level
				foreach (string subdir in subdirs)
				{
					GetWildcardDirectorySearchRecursive(subdir, level, ref parts, ref dirs);
				}
			}
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Move(string sourceDirName, string destDirName)
		{
			if (sourceDirName.Length < 260 && destDirName.Length < 260)
				Directory.Move(sourceDirName, destDirName);
			else
			{
				if (!NativeMethods.MoveFileW(sourceDirName.AddPrefix(), destDirName.AddPrefix()))
					LongPathExtensions.ThrowLastWin32Error();
			}
		}

		#endregion

		/// <summary>
		/// Returns every cumulative ancestor path below the root. With the prefix "\\?\C:\a\b", the
		/// first 4 split parts, "", "", "?" and "C:", form the root, and the result is [..\a,
		/// ..\a\b].
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]
		internal static List<string> SplitPath(string path)
		{
			var prefix = false;
			if (path.StartsWith(NativeMethods.LongPathPrefix))
				prefix = true;

			var parts = path.Split('\\');

			int startIndex;
			// Both start values skip the root segments.
			if (prefix)
				startIndex = string.Equals(parts[3], "UNC", StringComparison.OrdinalIgnoreCase) ? 6 : 4;
			else
				startIndex = 4;

			var result = new List<string>();
			var current = "";
			// Copy the drive letter or the LongFilePrefix
			for (int i = 0; i < startIndex; i++)
			{
				if (i > 0)
					current += @"\";
				current += parts[i];
			}

			for (; startIndex < parts.Length; startIndex++)
			{
				current = LongPathExtensions.Combine(current, parts[startIndex]);
				result.Add(current);
			}

			return result;
		}
	}
}
