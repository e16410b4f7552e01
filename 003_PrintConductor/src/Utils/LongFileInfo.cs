/*
 * Captures a one-time snapshot of a file's name, extension, existence, size and last write time,
 * read in the constructor through FindFirstFileW on the prefixed path. The properties only return
 * these stored fields, so later changes on disk are not seen; when the lookup fails, Exists is
 * false, Length is 0 and LastWriteTime keeps its default.
 */
using System;
using System.Runtime.CompilerServices;

namespace Utils
{
	public class LongFileInfo
	{
		private readonly string fullName;
		private readonly string name;
		private readonly string extension;
		private readonly long length;
		private readonly bool exists;
		private readonly DateTime lastWriteTime;

		[MethodImpl(MethodImplOptions.NoInlining)]
		public LongFileInfo(string filepath)
		{
			fullName = filepath;
			name = LongPath.GetFileName(filepath);
			extension = LongPath.GetExtension(filepath);

			IntPtr h = NativeMethods.FindFirstFileW(filepath.AddPrefix(), out var fd);
			if (h != (System.IntPtr)(-1L))
			{
				exists = true;
				// Joins the high and low 32-bit size halves: high 1 and low 16 give 4294967312.
				length = ((long)fd.nFileSizeHigh << 32) | fd.nFileSizeLow;
				try
				{
					// The low half is cast to uint so it is not sign-extended; if the conversion
					// throws, LastWriteTime stays at its default.
					lastWriteTime = DateTime.FromFileTime((((long)fd.ftLastWriteTime.dwHighDateTime) << 32) | (uint)fd.ftLastWriteTime.dwLowDateTime);
				}
				catch { }

				NativeMethods.FindClose(h);
			}
		}

		public string FullName
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get { return fullName; }
		}

		public string Name
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get { return name; }
		}

		public string Extension
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get { return extension; }
		}

		public long Length
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get { return length; }
		}

		public bool Exists
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get { return exists; }
		}

		public DateTime LastWriteTime
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get { return lastWriteTime; }
		}
	}
}
