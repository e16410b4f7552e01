using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text.RegularExpressions;

namespace Utils
{
	/// <summary>
	/// Shared helpers called across the library and the programs (files and folders, CRC,
	/// byte arrays, compression, wildcards).
	/// </summary>
	public static partial class Func
	{
		#region CRC-32 (zlib polynomial)

		private static readonly uint[] crcTable = MakeCrcTable();

		private static uint[] MakeCrcTable()
		{
			var table = new uint[256];
			for (uint n = 0; n < 256; n++)
			{
				uint c = n;
				for (int k = 0; k < 8; k++)
					c = (c & 1) != 0 ? 0xEDB88320u ^ (c >> 1) : c >> 1;
				table[n] = c;
			}
			return table;
		}

		/// <summary>
		/// One step of the CRC register, without the pre- and post-inversion (the key update of
		/// the ZIP stream cipher).
		/// </summary>
		public static uint CRCByte(uint crc, byte b)
		{
			return crcTable[(crc ^ b) & 0xFF] ^ (crc >> 8);
		}

		/// <summary>
		/// Continues a CRC-32 over data, as zlib's crc32(crc, buf, len): CRCUpdate(0, data) is the
		/// CRC-32 of data.
		/// </summary>
		public static uint CRCUpdate(uint crc, byte[] data)
		{
			crc ^= 0xFFFFFFFFu;
			foreach (var b in data)
				crc = CRCByte(crc, b);
			return crc ^ 0xFFFFFFFFu;
		}

		#endregion

		#region Byte arrays

		public static bool ByteArrayCompare(byte[] a, int aOffset, byte[] b, int bOffset, int length)
		{
			if (a == null || b == null || aOffset + length > a.Length || bOffset + length > b.Length)
				return false;
			for (int i = 0; i < length; i++)
				if (a[aOffset + i] != b[bOffset + i])
					return false;
			return true;
		}

		/// <summary>
		/// Whether the two arrays agree over the length of the shorter: a signature kept in a
		/// fixed-size field (InstallInfoData.sign holds 16 bytes of its 17-character text) matches
		/// the full text.
		/// </summary>
		public static bool ByteArrayCompare(byte[] a, byte[] b)
		{
			return a != null && b != null && ByteArrayCompare(a, 0, b, 0, Math.Min(a.Length, b.Length));
		}

		/// <summary>
		/// Index of the first occurrence of pattern in data, or -1.
		/// </summary>
		public static int ByteArrayFind(byte[] data, byte[] pattern)
		{
			if (data == null || pattern == null || pattern.Length == 0)
				return -1;
			for (int i = 0; i + pattern.Length <= data.Length; i++)
				if (ByteArrayCompare(data, i, pattern, 0, pattern.Length))
					return i;
			return -1;
		}

		#endregion

		#region Streams

		/// <summary>
		/// The text as a UTF-8 stream with its byte order mark, so that a reader of any default
		/// encoding reads it back unchanged.
		/// </summary>
		public static Stream StreamFromString(string s)
		{
			var enc = new UTF8Encoding(true);
			var ms = new MemoryStream();
			var pre = enc.GetPreamble();
			ms.Write(pre, 0, pre.Length);
			var bytes = enc.GetBytes(s ?? "");
			ms.Write(bytes, 0, bytes.Length);
			ms.Position = 0;
			return ms;
		}

		/// <summary>
		/// Compresses data (raw Deflate) into to; with leaveOpen, to stays usable afterwards.
		/// </summary>
		public static bool DeflateStream(byte[] from, Stream to, bool leaveOpen)
		{
			try
			{
				using (var ds = new System.IO.Compression.DeflateStream(to, CompressionMode.Compress, leaveOpen))
					ds.Write(from, 0, from.Length);
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Decompresses raw Deflate data from from into to; with leaveOpen, to stays usable.
		/// </summary>
		public static bool InflateStream(Stream from, Stream to, bool leaveOpen)
		{
			try
			{
				using (var ds = new System.IO.Compression.DeflateStream(from, CompressionMode.Decompress, leaveOpen))
					ds.CopyTo(to);
				return true;
			}
			catch
			{
				return false;
			}
		}

		#endregion

		#region Files and folders

		public static string AppendTrailingSlash(string path)
		{
			if (string.IsNullOrEmpty(path) || path.EndsWith("\\") || path.EndsWith("/"))
				return path;
			return path + "\\";
		}

		public static bool FileExists(string path)
		{
			return !string.IsNullOrEmpty(path) && LongFile.Exists(path);
		}

		public static bool FolderExists(string path)
		{
			return !string.IsNullOrEmpty(path) && LongDirectory.Exists(path);
		}

		/// <summary>
		/// Creates the folder with its parents; true when it exists afterwards.
		/// </summary>
		public static bool CreateFolder(string path)
		{
			if (string.IsNullOrEmpty(path))
				return false;
			try
			{
				if (!LongDirectory.Exists(path))
					LongDirectory.CreateDirectory(path);
				return LongDirectory.Exists(path);
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Deletes the folder with everything in it; true when it is gone afterwards.
		/// </summary>
		public static bool DeleteFolder(string path)
		{
			if (string.IsNullOrEmpty(path))
				return false;
			try
			{
				if (LongDirectory.Exists(path))
				{
					// The framework's delete first; the prefixed native one for trees it cannot
					// reach (names past 260 characters).
					try { Directory.Delete(path, true); }
					catch { LongDirectory.Delete(path, true); }
				}
				return !LongDirectory.Exists(path);
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Deletes the file, read-only or not; true when it is gone afterwards.
		/// </summary>
		public static bool DeleteFile(string path)
		{
			if (string.IsNullOrEmpty(path))
				return false;
			try
			{
				if (LongFile.Exists(path))
				{
					LongFile.SetAttributes(path, FileAttributes.Normal);
					LongFile.Delete(path);
				}
				return !LongFile.Exists(path);
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Renames (moves) a file; true on success.
		/// </summary>
		public static bool RenameFile(this string from, string to)
		{
			try
			{
				LongFile.Move(from, to);
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Creates (when create is set) and returns a new folder "prefix_N" under parent that did
		/// not exist before.
		/// </summary>
		public static string GetUniqueFolder(this string parent, string prefix, bool create)
		{
			var rnd = new Random();
			string path;
			do
			{
				path = AppendTrailingSlash(parent) + prefix + "_" + rnd.Next(0x100000, 0xFFFFFF).ToString("x");
			} while (LongDirectory.Exists(path) || LongFile.Exists(path));
			if (create)
				CreateFolder(path);
			return path;
		}

		/// <summary>
		/// The path itself when no file or folder has it, else "name (N).ext" with the first free N.
		/// </summary>
		public static string MakeFilenameUnique(this string path)
		{
			if (!LongFile.Exists(path) && !LongDirectory.Exists(path))
				return path;
			var dir = LongPath.GetDirectoryName(path);
			var name = LongPath.GetFileNameWithoutExtension(path);
			var ext = LongPath.GetExtension(path);
			for (int i = 1; ; i++)
			{
				var candidate = LongPath.Combine(dir, name + " (" + i + ")" + ext);
				if (!LongFile.Exists(candidate) && !LongDirectory.Exists(candidate))
					return candidate;
			}
		}

		public enum CopyFileMode
		{
			/// <summary>The target is replaced.</summary>
			Overwrite,
			/// <summary>An existing target is kept.</summary>
			Existing,
			/// <summary>An existing target is replaced only when its size differs.</summary>
			FileSizeCheck,
		}

		/// <summary>
		/// Copies a file, creating the target folder; true when the target is there afterwards.
		/// </summary>
		public static bool CopyFile(string from, string to, CopyFileMode mode)
		{
			try
			{
				if (LongFile.Exists(to))
				{
					if (mode == CopyFileMode.Existing)
						return true;
					if (mode == CopyFileMode.FileSizeCheck && new FileInfo(from).Length == new FileInfo(to).Length)
						return true;
				}
				CreateFolder(LongPath.GetDirectoryName(to));
				LongFile.Copy(from, to, true);
				return LongFile.Exists(to);
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// A path "folder\prefixN.ext" that no file has yet (nothing is created).
		/// </summary>
		public static string GetUniqueFilepath(string folder, string prefix, string ext)
		{
			if (!string.IsNullOrEmpty(ext) && !ext.StartsWith("."))
				ext = "." + ext;
			var rnd = new Random();
			string path;
			do
			{
				path = AppendTrailingSlash(folder) + prefix + rnd.Next(0x100000, 0xFFFFFF).ToString("x") + ext;
			} while (LongFile.Exists(path));
			return path;
		}

		/// <summary>
		/// Creates the folder and lets all users modify what is in it; false when either fails.
		/// </summary>
		public static bool Folder_GrantAccess(string path)
		{
			if (!CreateFolder(path))
				return false;
			try
			{
				var dir = new DirectoryInfo(path);
				var security = dir.GetAccessControl();
				security.AddAccessRule(new FileSystemAccessRule(new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null),
					FileSystemRights.Modify, InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
					PropagationFlags.None, AccessControlType.Allow));
				dir.SetAccessControl(security);
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// True when a file can be created in the folder (a probe file is made and deleted).
		/// </summary>
		public static bool IsFolderWritable(string path)
		{
			try
			{
				var probe = GetUniqueFilepath(path, "~wtest", ".tmp");
				using (LongFile.Create(probe)) { }
				DeleteFile(probe);
				return true;
			}
			catch
			{
				return false;
			}
		}

		/// <summary>
		/// Keeps the numkeep newest files named namePrefix*extension in folder and deletes the
		/// older ones.
		/// </summary>
		public static void FilesGarbageCollector(string folder, string namePrefix, string extension, int numkeep)
		{
			try
			{
				if (!Directory.Exists(folder))
					return;
				var ext = extension ?? "";
				if (ext.Length > 0 && !ext.StartsWith("."))
					ext = "." + ext;
				var old = new DirectoryInfo(folder).GetFiles((namePrefix ?? "") + "*" + ext)
					.OrderByDescending(f => f.LastWriteTimeUtc)
					.Skip(Math.Max(numkeep, 0));
				foreach (var f in old)
					DeleteFile(f.FullName);
			}
			catch { }
		}

		#endregion

		#region Structs and memory

		public static T BytesToStruct<T>(byte[] bytes) where T : struct
		{
			var handle = GCHandle.Alloc(bytes, GCHandleType.Pinned);
			try
			{
				return (T)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(T));
			}
			finally
			{
				handle.Free();
			}
		}

		public static byte[] StructToBytes<T>(T value) where T : struct
		{
			var bytes = new byte[Marshal.SizeOf(typeof(T))];
			var handle = GCHandle.Alloc(bytes, GCHandleType.Pinned);
			try
			{
				Marshal.StructureToPtr(value, handle.AddrOfPinnedObject(), false);
			}
			finally
			{
				handle.Free();
			}
			return bytes;
		}

		public static bool MemEquals(IntPtr a, IntPtr b, int length)
		{
			return MemEquals(a, b, 0, length);
		}

		/// <summary>
		/// Compares length bytes of two unmanaged blocks, starting offset bytes into each.
		/// </summary>
		public static bool MemEquals(IntPtr a, IntPtr b, int offset, int length)
		{
			for (int i = 0; i < length; i++)
				if (Marshal.ReadByte(a, offset + i) != Marshal.ReadByte(b, offset + i))
					return false;
			return true;
		}

		public static void Swap<T>(IList<T> list, int i, int j)
		{
			T t = list[i];
			list[i] = list[j];
			list[j] = t;
		}

		#endregion

		#region Time, build and resources

		public static long ConvertToUnixTimestamp(DateTime date)
		{
			return (long)(date.ToUniversalTime() - new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds;
		}

		/// <summary>
		/// When the assembly (the entry assembly by default) was built: its file's write time.
		/// </summary>
		private static DateTime GetBuildTime(Assembly assembly)
		{
			assembly = assembly ?? Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
			try
			{
				return File.GetLastWriteTime(assembly.Location);
			}
			catch
			{
				return DateTime.MinValue;
			}
		}

		public static string GetBuildTimeAsString(Assembly assembly = null)
		{
			return GetBuildTime(assembly).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// The build time as a 32-bit Unix time stamp.
		/// </summary>
		public static int GetBuildNumberAsShortTimestamp(Assembly assembly = null)
		{
			return (int)ConvertToUnixTimestamp(GetBuildTime(assembly));
		}

		/// <summary>
		/// Text of a resource embedded in the entry assembly, found by its name or the end of it;
		/// null when there is none.
		/// </summary>
		public static string GetResourceDataAsString(string name)
		{
			var assembly = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
			var resName = assembly.GetManifestResourceNames().FirstOrDefault(n => n == name || n.EndsWith("." + name, StringComparison.OrdinalIgnoreCase));
			if (resName == null)
				return null;
			using (var stream = assembly.GetManifestResourceStream(resName))
			using (var reader = new StreamReader(stream, true))
				return reader.ReadToEnd();
		}

		/// <summary>
		/// The encoding given by the file's byte order mark, else defaultEncoding.
		/// </summary>
		public static Encoding GetFileEncoding(string filepath, Encoding defaultEncoding)
		{
			var bom = new byte[4];
			int n;
			using (var fs = LongFile.Open(filepath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
				n = fs.Read(bom, 0, 4);
			if (n >= 3 && bom[0] == 0xEF && bom[1] == 0xBB && bom[2] == 0xBF) return Encoding.UTF8;
			if (n >= 4 && bom[0] == 0xFF && bom[1] == 0xFE && bom[2] == 0 && bom[3] == 0) return Encoding.UTF32;
			if (n >= 2 && bom[0] == 0xFF && bom[1] == 0xFE) return Encoding.Unicode;
			if (n >= 2 && bom[0] == 0xFE && bom[1] == 0xFF) return Encoding.BigEndianUnicode;
			return defaultEncoding;
		}

		#endregion

		#region Text

		/// <summary>
		/// The step as a verb in -ing form, for progress texts.
		/// </summary>
		public static string GetDescription_Ing(ProcId procId)
		{
			switch (procId)
			{
				case ProcId.GetDocInfo: return "analyzing";
				case ProcId.ConvertFile: return "converting";
				case ProcId.ExtractEmbeddedFiles: return "extracting attachments";
				case ProcId.OCR: return "recognizing text";
				case ProcId.Print: return "printing";
				case ProcId.CopyFile: return "copying";
				case ProcId.CombineList: return "combining";
				case ProcId.PageAutoRotate: return "auto-rotating pages";
				case ProcId.PageSplit: return "splitting pages";
				case ProcId.AddTextWatermark: return "adding text watermark";
				case ProcId.AddImageWatermark: return "adding image watermark";
				case ProcId.AddTextAnnotation: return "adding text annotation";
				case ProcId.PageResize: return "resizing pages";
				case ProcId.PageRotate: return "rotating pages";
				default: return "processing";
			}
		}

		/// <summary>
		/// A byte count in the largest unit that keeps it at least 1, e.g. 1536 gives "1.5 KB".
		/// </summary>
		public static string ByteSize2ShortString(long size)
		{
			string[] units = { "bytes", "KB", "MB", "GB", "TB" };
			double value = size;
			int unit = 0;
			while (Math.Abs(value) >= 1024 && unit < units.Length - 1)
			{
				value /= 1024;
				unit++;
			}
			return unit == 0 ? size + " " + units[0] : value.ToString("0.#") + " " + units[unit];
		}

		public static string ByteSize2ShortString(ulong size)
		{
			return ByteSize2ShortString((long)size);
		}

		/// <summary>
		/// The full path with one kind of separator and no trailing separator (a drive root keeps
		/// its own).
		/// </summary>
		public static string NormalizePath(string path)
		{
			if (string.IsNullOrEmpty(path))
				return path;
			path = LongPath.GetFullPath(path.Replace('/', '\\'));
			return path.Length > 3 ? path.TrimEnd('\\') : path;
		}

		#endregion

		#region File types in INI files

		/// <summary>
		/// The type whose extension (without the dot) the entry holds; Unknown when none fits.
		/// </summary>
		public static FileType GetFileType(this IniFile ini, string section, string key, FilesInfo fileInfo)
		{
			return fileInfo.GetFileType(ini.GetString(section, key, ""), out FileType ft) == ERetcode.rc_Ok ? ft : FileType.Unknown;
		}

		public static void SetFileType(this IniFile ini, string section, string key, FilesInfo fileInfo, FileType type)
		{
			ini.SetString(section, key, fileInfo.GetFileExtensionByType(type));
		}

		/// <summary>
		/// The types of the extensions the entry lists; null when the entry is missing.
		/// </summary>
		public static List<FileType> GetFileTypesList(this IniFile ini, string section, string key, FilesInfo fileInfo)
		{
			if (!ini.EntryExists(section, key))
				return null;
			var result = new List<FileType>();
			foreach (var ext in ini.GetStringList(section, key) ?? new List<string>())
				if (fileInfo.GetFileType(ext, out FileType ft) == ERetcode.rc_Ok)
					result.Add(ft);
			return result;
		}

		public static void SetFileTypesList(this IniFile ini, string section, string key, FilesInfo fileInfo, List<FileType> types)
		{
			ini.RemoveEntry(section, key);
			ini.SetStringList(section, key, types?.Select(t => fileInfo.GetFileExtensionByType(t)).ToList());
		}

		#endregion

		#region Processes

		/// <summary>
		/// Kills the process (and with killSubprocesses the processes it started); errors are
		/// ignored.
		/// </summary>
		public static void KillProcess(System.Diagnostics.Process process, bool killSubprocesses)
		{
			if (process == null)
				return;
			try
			{
				if (killSubprocesses)
					Win32.KillAllSubprocessesByPid((uint)process.Id);
				if (!process.HasExited)
					process.Kill();
				process.WaitForExit(5000);
			}
			catch { }
		}

		#endregion

		#region Wildcards

		/// <summary>
		/// True when text matches the mask, where * stands for any run of characters and ? for
		/// one character.
		/// </summary>
		public static bool IsMatchFilenameWithWildCards(this string text, string mask, bool caseSensitive = false)
		{
			if (text == null || string.IsNullOrEmpty(mask))
				return false;
			// "*.*" matches names without a dot too, as in the Windows shell.
			if (mask == "*.*")
				return true;
			var pattern = "^" + Regex.Escape(mask).Replace(@"\*", ".*").Replace(@"\?", ".") + "$";
			return Regex.IsMatch(text, pattern, caseSensitive ? RegexOptions.None : RegexOptions.IgnoreCase);
		}

		/// <summary>
		/// True when text matches any of the masks.
		/// </summary>
		public static bool IsMatchTextWithWildCardsList(this string text, IEnumerable<string> masks, bool caseSensitive = false)
		{
			return masks != null && masks.Any(m => IsMatchFilenameWithWildCards(text, m, caseSensitive));
		}

		#endregion
	}
}
