using System;
using Microsoft.Win32.SafeHandles;
using System.ComponentModel;
using System.IO;
using System.Runtime.CompilerServices;
using System.Text;

namespace Utils
{
	/// <summary>
	/// Implement some file methods that I need, except with long file support
	/// So far just the same static methods that I find myself using:-
	/// Exists, Delete, Copy, Move, Create, Open, ReadAllBytes, ReadAllText, WriteAllBytes, WriteAllText,
	/// GetLastWriteTime, SetAttributes, SetCreationTime, SetLastAccessTime
	/// SetLastWriteTime
	/// plus some new methods AppendAllText, ReadAllLines, OpenWrite
	/// Called LongFile to match System.IO.File => does same just for long paths
	/// </summary>
	public static class LongFile
	{
		/// <summary>
		/// Access masks passed as dwDesiredAccess to CreateFileW for generic read and generic write
		/// on files.
		/// </summary>
		private const UInt32 FileGenericRead = 0x120089;
		private const UInt32 FileGenericWrite = 0x120116;

		/// <summary>
		/// Share flags for CreateFileW; they can be ORed, e.g. ShareRead | ShareWrite = 3.
		/// </summary>
		private const UInt32 ShareNone = 0;
		private const UInt32 ShareRead = 1;
		private const UInt32 ShareWrite = 2;
		private const UInt32 ShareDelete = 4;

		/// <summary>
		/// Creation dispositions for CreateFileW, numbered 1 to 5 as the API expects.
		/// </summary>
		private const UInt32 CreateNew = 1;
		private const UInt32 CreateAlways = 2;
		private const UInt32 OpenExisting = 3;
		private const UInt32 OpenAlways = 4;
		private const UInt32 TruncateExisting = 5;

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static bool Exists(string path)
		{
			// Paths under 260 characters fit the classic MAX_PATH limit and go to System.IO.File;
			// longer ones get the \\?\ prefix so the wide Win32 calls accept up to about 32,767
			// characters.
			if (path.Length < 260) return File.Exists(path);
			// GetFileAttributesW returns 0xFFFFFFFF (INVALID_FILE_ATTRIBUTES) when the path cannot
			// be found or queried, so any other value means it exists.
			return NativeMethods.GetFileAttributesW(LongPathCommon.AddBackslashBackslashQuestionMark(path)) != 0xFFFFFFFF;
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Delete(string path)
		{
			if (path.Length < 260)
			{
				File.Delete(path);
				return;
			}

			if (!NativeMethods.DeleteFileW(LongPathCommon.AddBackslashBackslashQuestionMark(path))) LongPathCommon.ThrowLastWin32Error();
		}


		/// <summary>
		/// Appends "contents" to the end of the file at given path location, using the default encoding
		/// </summary>
		/// <param name="path">Filename</param>
		/// <param name="contents">The text contents to append to end of file</param>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void AppendAllText(string path, string contents)
		{
			AppendAllText(path, contents, Encoding.Default);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void AppendAllText(string path, string contents, Encoding encoding)
		{
			if (path.Length < 260)
			{
				File.AppendAllText(path, contents, encoding);
				return;
			}
			using (SafeFileHandle h = LongFile.OpenWriteSafeHandle(LongPathCommon.AddBackslashBackslashQuestionMark(path)))
			{
				using (FileStream stream = new FileStream(h, FileAccess.Write))
				{
					Byte[] bytes = encoding.GetBytes(contents);
					// The handle is opened at offset zero, so the position is moved to the current
					// length before writing to append rather than overwrite.
					stream.Position = stream.Length;
					stream.Write(bytes, 0, bytes.Length);
				}
			}
		}


		/// <summary>
		/// Write "contents" to the specified file, overwriting the file if it already exists, else create the file
		/// </summary>
		/// <param name="path">Filename</param>
		/// <param name="contents">The text contents to write to file</param>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void WriteAllText(string path, string contents)
		{
			WriteAllText(path, contents, Encoding.Default);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void WriteAllText(string path, string contents, Encoding encoding)
		{
			if (path.Length < 260)
			{
				File.WriteAllText(path, contents, encoding);
				return;
			}
			using (SafeFileHandle h = LongFile.CreateSafeHandle(LongPathCommon.AddBackslashBackslashQuestionMark(path)))
			{
				using (FileStream stream = new FileStream(h, FileAccess.Write))
				{
					Byte[] bytes = encoding.GetBytes(contents);
					stream.Write(bytes, 0, bytes.Length);
				}
			}
		}


		/// <summary>
		///  Write bytes to the specified file, overwriting the file if it already exists, else create the file
		/// </summary>
		/// <param name="path">Filename</param>
		/// <param name="bytes">The bytes to write to file</param>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void WriteAllBytes(string path, Byte[] bytes)
		{
			if (path.Length < 260)
			{
				File.WriteAllBytes(path, bytes);
				return;
			}
			using (SafeFileHandle h = LongFile.CreateSafeHandle(LongPathCommon.AddBackslashBackslashQuestionMark(path)))
			{
				using (FileStream stream = new FileStream(h, FileAccess.Write))
				{
					stream.Write(bytes, 0, bytes.Length);
				}
			}
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Copy(string sourceFileName, string destFileName)
		{
			Copy(sourceFileName, destFileName, false);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Copy(string sourceFileName, string destFileName, bool overwrite)
		{
			// The native path is used as soon as either name reaches 260 characters, since
			// File.Copy would reject the long one.
			if ((sourceFileName.Length < 260) && (destFileName.Length < 260))
			{
				File.Copy(sourceFileName, destFileName, overwrite);
				return;
			}
			// CopyFileW takes bFailIfExists, which is the inverse of overwrite, hence the
			// negation.
			if (!NativeMethods.CopyFileW(LongPathCommon.AddBackslashBackslashQuestionMark(sourceFileName), LongPathCommon.AddBackslashBackslashQuestionMark(destFileName), !overwrite)) LongPathCommon.ThrowLastWin32Error(); // note that CopyFileW bFailIfExists argument is opposite of overwrite
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void Move(string sourceFileName, string destFileName)
		{
			// As with Copy, one long name is enough to need the native call for both.
			if ((sourceFileName.Length < 260) && (destFileName.Length < 260))
			{
				File.Move(sourceFileName, destFileName);
				return;
			}

			if (!NativeMethods.MoveFileW(LongPathCommon.AddBackslashBackslashQuestionMark(sourceFileName), LongPathCommon.AddBackslashBackslashQuestionMark(destFileName))) LongPathCommon.ThrowLastWin32Error();
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		public static String ReadAllText(String path)
		{
			return ReadAllText(path, Encoding.Default);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static String ReadAllText(String path, Encoding encoding)
		{
			if (path.Length < 260) return File.ReadAllText(path, encoding);
			using (SafeFileHandle h = LongFile.OpenReadSafeHandle(LongPathCommon.AddBackslashBackslashQuestionMark(path)))
			{
				using (FileStream stream = new FileStream(h, FileAccess.Read))
				{
					// The buffer is sized from the stream length at open time, so the file is read
					// into exactly that many bytes in one call.
					Byte[] bytes = new Byte[stream.Length];
					stream.Read(bytes, 0, bytes.Length);
					return encoding.GetString(bytes);
				}
			}
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		public static String[] ReadAllLines(String path)
		{
			return ReadAllLines(path, Encoding.Default);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static String[] ReadAllLines(String path, Encoding encoding)
		{
			if (path.Length < 260) return File.ReadAllLines(path, encoding);
			using (SafeFileHandle h = LongFile.OpenReadSafeHandle(LongPathCommon.AddBackslashBackslashQuestionMark(path)))
			{
				using (FileStream stream = new FileStream(h, FileAccess.Read))
				{
					Byte[] bytes = new Byte[stream.Length];
					stream.Read(bytes, 0, bytes.Length);
					String content = encoding.GetString(bytes);
					// A file with any CRLF is split on CRLF only; otherwise lines are split on
					// bare LF. A trailing newline yields a final empty string, and an empty file
					// yields one empty line.
					if (content.Contains("\r\n")) return content.Split(new string[] { "\r\n" }, StringSplitOptions.None);
					return content.Split('\n');
				}
			}
		}


		/// <summary>
		/// Read given file and return contents as a byte array of bytes. Supports long filenames
		/// </summary>
		/// <param name="path">Filename</param>
		/// <returns>Byte[] containing contents of file</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static Byte[] ReadAllBytes(String path)
		{
			if (path.Length < 260) return File.ReadAllBytes(path);
			using (SafeFileHandle h = LongFile.OpenReadSafeHandle(LongPathCommon.AddBackslashBackslashQuestionMark(path)))
			{
				using (FileStream stream = new FileStream(h, FileAccess.Read))
				{
					Byte[] bytes = new Byte[stream.Length];
					stream.Read(bytes, 0, bytes.Length);
					return bytes;
				}
			}
		}


		/// <summary>
		/// Set file attributes (eg. read only, hidden, etc). Supports long file paths
		/// </summary>
		/// <param name="path">Filename</param>
		/// <param name="attributes">The attributes to set</param>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void SetAttributes(String path, FileAttributes attributes)
		{
			if (path.Length < 260)
			{
				File.SetAttributes(path, attributes);
				return;
			}
			NativeMethods.SetFileAttributesW(LongPathCommon.AddBackslashBackslashQuestionMark(path), (UInt32)attributes);
		}


		/// <summary>
		/// Helper static method to create a long file filename .net 2.0 does not support long filenames
		/// so this implements it a bit :-)
		/// </summary>
		/// <param name="path">String filename, preferably with a long path</param>
		/// <returns>SafeFileHandle</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		static SafeFileHandle OpenWriteSafeHandle(String path)
		{
			// Internal callers may pass either a short path or one already prefixed, so the prefix
			// is added only when the length reaches 260.
			if (path.Length >= 260) path = LongPathCommon.AddBackslashBackslashQuestionMark(path);
			// Tries CreateNew first so a missing file is created; if that fails because the file
			// already exists, the second call opens it with OpenExisting. Callers then seek to the
			// end themselves to append.
			SafeFileHandle h = NativeMethods.CreateFileW(path, FileGenericWrite, ShareNone, IntPtr.Zero, CreateNew, 0, IntPtr.Zero);
			if (h.IsInvalid)
			{
				// Only an error from this second attempt is thrown, so the exception reflects why
				// the existing file could not be opened.
				h = NativeMethods.CreateFileW(path, FileGenericWrite, ShareNone, IntPtr.Zero, OpenExisting, 0, IntPtr.Zero);
				if (h.IsInvalid) LongPathCommon.ThrowLastWin32Error();
			}
			return h;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		static SafeFileHandle CreateSafeHandle(String path)
		{
			if (path.Length >= 260) path = LongPathCommon.AddBackslashBackslashQuestionMark(path);
			// CreateAlways truncates an existing file to zero length, so Write*All* calls replace
			// the whole content.
			SafeFileHandle h = NativeMethods.CreateFileW(path, FileGenericWrite, ShareNone, IntPtr.Zero, CreateAlways, 0, IntPtr.Zero);
			if (h.IsInvalid)
				LongPathCommon.ThrowLastWin32Error();
			return h;
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		internal static SafeFileHandle OpenReadSafeHandle(String path)
		{
			if (path.Length >= 260) path = LongPathCommon.AddBackslashBackslashQuestionMark(path);
			// Read handles share read access so other readers can open the file at the same time,
			// but no writer can.
			SafeFileHandle h = NativeMethods.CreateFileW(path, FileGenericRead, ShareRead, IntPtr.Zero, OpenExisting, 0, IntPtr.Zero);
			if (h.IsInvalid) LongPathCommon.ThrowLastWin32Error();
			return h;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		internal static SafeFileHandle OpenWriteSafeHandle2(String path)
		{
			if (path.Length >= 260) path = LongPathCommon.AddBackslashBackslashQuestionMark(path);
			// Opens for both read and write with no sharing; the file-time setters need write
			// access to change stamps, and the file must already exist.
			SafeFileHandle h = NativeMethods.CreateFileW(path, FileGenericRead | FileGenericWrite, ShareNone, IntPtr.Zero, OpenExisting, 0, IntPtr.Zero);
			if (h.IsInvalid) LongPathCommon.ThrowLastWin32Error();
			return h;
		}

		/// <summary>
		/// Get a FileStream object given a filename, as well as the access type. Will accept long filenames
		/// pass in var access as FileAccess.Write to return a Write FileStream object else will default to FileAccess.Read
		/// </summary>
		/// <param name="filename">Filename to open</param>
		/// <param name="access">Specify if FileStream is to be used for writing, else defaults to read</param>
		/// <returns>FileStream object</returns>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static FileStream GetFileStream(String filename, FileAccess access = FileAccess.Read)
		{
			// Unlike the other helpers this always adds the prefix, so even short paths go through
			// CreateFileW.
			String longPath = LongPathCommon.AddBackslashBackslashQuestionMark(filename);
			SafeFileHandle h;
			if (access == FileAccess.Write)
			{
				// Write access also includes read and opens only an existing file; it never
				// creates one.
				h = NativeMethods.CreateFileW(longPath, FileGenericRead | FileGenericWrite, ShareNone, IntPtr.Zero, OpenExisting, 0, IntPtr.Zero);
			}
			else // default to Read access
			{
				h = NativeMethods.CreateFileW(longPath, FileGenericRead, ShareRead, IntPtr.Zero, OpenExisting, 0, IntPtr.Zero);
			}
			if (h.IsInvalid) LongPathCommon.ThrowLastWin32Error();
			return new FileStream(h, access);
		}


		/// <summary>
		/// Open for writing, given a full path filename, supports long path length (note max path length is 32,767, vs 299 or 260 for non long filenames)
		/// </summary>
		/// <param name="path">Filename, can be short filename or long filename</param>
		[MethodImpl(MethodImplOptions.NoInlining)]
		public static FileStream OpenWrite(String path)
		{
			return GetFileStream(path, FileAccess.Write);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static FileStream Open(String path, FileMode mode, FileAccess access, FileShare share)
		{
			// Each FileMode is mapped to its CreateFileW disposition; any unmatched value leaves
			// 0.
			UInt32 dwCreationDisposition = 0U;
			switch (mode)
			{
				case FileMode.CreateNew:
					dwCreationDisposition = CreateNew;
					break;
				case FileMode.Create:
					dwCreationDisposition = CreateAlways;
					break;
				case FileMode.Open:
					dwCreationDisposition = OpenExisting;
					break;
				case FileMode.OpenOrCreate:
					dwCreationDisposition = OpenAlways;
					break;
				case FileMode.Truncate:
					dwCreationDisposition = TruncateExisting;
					break;
				case FileMode.Append:
					dwCreationDisposition = OpenAlways;
					break;
			}

			// FileAccess is translated to generic access masks; ReadWrite combines both.
			UInt32 dwaccess = 0U;
			switch (access)
			{
				case FileAccess.Read:
					dwaccess = FileGenericRead;
					break;
				case FileAccess.Write:
					dwaccess = FileGenericWrite;
					break;
				case FileAccess.ReadWrite:
					dwaccess = FileGenericRead | FileGenericWrite;
					break;
			}
			UInt32 dwShareMode = 0U;
			// FileShare values are translated to the native share bits; only the combinations
			// listed here are mapped, and others leave 0, meaning no sharing.
			switch (share)
			{
				case FileShare.None:
					dwShareMode = ShareNone;
					break;
				case FileShare.Read:
					dwShareMode = ShareRead;
					break;
				case FileShare.Write:
					dwShareMode = ShareWrite;
					break;
				case FileShare.ReadWrite:
					dwShareMode = ShareRead | ShareWrite;
					break;
				case FileShare.Delete:
					dwShareMode = ShareDelete;
					break;
				case FileShare.Inheritable:
					dwShareMode = (UInt32)FileShare.Inheritable;
					break;
			}
			SafeFileHandle h = NativeMethods.CreateFileW(LongPathCommon.AddBackslashBackslashQuestionMark(path), dwaccess, dwShareMode, IntPtr.Zero, dwCreationDisposition, 0U, IntPtr.Zero);
			if (h.IsInvalid) LongPathCommon.ThrowLastWin32Error();
			FileStream fs = new FileStream(h, access);
			if (mode == FileMode.Append) fs.Seek(0, SeekOrigin.End);
			return fs;
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		public static FileStream Create(String path)
		{
			// Matches File.Create: truncate or create, open for read and write, and share nothing.
			return Open(path, FileMode.Create, FileAccess.ReadWrite, FileShare.None);
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void SetCreationTime(String path, DateTime creationTime)
		{
			using (SafeFileHandle h = OpenWriteSafeHandle2(path))
			{
				Int64 created = 0, accessed = 0, written = 0;
				// The existing times are read first so that SetFileTime can write back the two
				// stamps that are not being changed, leaving only the creation time different.
				NativeMethods.GetFileTime(h, ref created, ref accessed, ref written);
				// SetFileTime takes UTC file time, so the value is converted with ToFileTimeUtc
				// whatever the Kind of the DateTime passed in.
				Int64 newTime = creationTime.ToFileTimeUtc();
				if (!NativeMethods.SetFileTime(h, ref newTime, ref accessed, ref written)) throw new Win32Exception();
			}
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void SetLastAccessTime(String path, DateTime lastAccessTime)
		{
			using (SafeFileHandle h = OpenWriteSafeHandle2(path))
			{
				Int64 created = 0, accessed = 0, written = 0;
				// Reads all three stamps so the creation and write times can be passed back
				// unchanged alongside the new access time.
				NativeMethods.GetFileTime(h, ref created, ref accessed, ref written);
				Int64 newTime = lastAccessTime.ToFileTimeUtc();
				if (!NativeMethods.SetFileTime(h, ref created, ref newTime, ref written)) throw new Win32Exception();
			}
		}


		[MethodImpl(MethodImplOptions.NoInlining)]
		public static void SetLastWriteTime(String path, DateTime lastWriteTime)
		{
			using (SafeFileHandle h = OpenWriteSafeHandle2(path))
			{
				Int64 created = 0, accessed = 0, written = 0;
				// Reads all three stamps so the creation and access times can be passed back
				// unchanged alongside the new write time.
				NativeMethods.GetFileTime(h, ref created, ref accessed, ref written);
				Int64 newTime = lastWriteTime.ToFileTimeUtc();
				if (!NativeMethods.SetFileTime(h, ref created, ref accessed, ref newTime)) throw new Win32Exception();
			}
		}


		/// <summary>
		/// The file's last write time; false (and DateTime.MinValue) when the file cannot be found.
		/// </summary>
		public static bool TryGetLastWriteTime(String path, out DateTime lastWriteTime)
		{
			lastWriteTime = DateTime.MinValue;
			if (!Exists(path))
				return false;
			lastWriteTime = GetLastWriteTime(path);
			return true;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public static DateTime GetLastWriteTime(String path)
		{
			// If FindFirstFileW fails the current local time is returned rather than an exception
			// being thrown.
			DateTime result = DateTime.Now;
			NativeMethods.WIN32_FIND_DATA findData;
			IntPtr h = NativeMethods.FindFirstFileW(LongPathCommon.AddBackslashBackslashQuestionMark(path), out findData);
			// FindFirstFileW signals failure with INVALID_HANDLE_VALUE, which is -1.
			if (h != (IntPtr)(-1L))
			{
				try
				{
					// FILETIME splits a 64-bit count into two 32-bit halves; the low half is cast
					// to UInt32 so a value with its top bit set is added as a positive number
					// instead of being sign-extended into the high half.
					result = DateTime.FromFileTime(((Int64)findData.ftLastWriteTime.dwHighDateTime << 32) + (UInt32)findData.ftLastWriteTime.dwLowDateTime);
				}
				catch { }
				// Find handles must be closed with FindClose, not CloseHandle, which is why this
				// is a raw IntPtr rather than a SafeFileHandle.
				NativeMethods.FindClose(h);
			}
			return result;
		}
	}
}
