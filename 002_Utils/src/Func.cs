using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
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

		public static bool ByteArrayCompare(byte[] a, byte[] b)
		{
			return a != null && b != null && a.Length == b.Length && ByteArrayCompare(a, 0, b, 0, a.Length);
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
					LongDirectory.Delete(path, true);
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
