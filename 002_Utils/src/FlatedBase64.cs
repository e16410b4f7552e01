/*
 * Packs bytes into Base64 text and back. Encode writes a 10-byte packed header (two marker bytes,
 * the input length and its CRC), then the deflated data, and Base64-encodes it all with line
 * breaks. Decode reverses this and rejects input whose markers, inflated length or CRC do not
 * match.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace Utils
{
public static class FlatedBase64
{
	[StructLayout(LayoutKind.Sequential, Pack = 1)]
	private struct FlatedHdr
	{
		public byte sign0;  // 0
		public byte sign1;  // 1
		public UInt32 size; // 2
		public UInt32 crc;  // 6
		public FlatedHdr(UInt32 size, UInt32 crc)
		{
			this.sign0 = 0x77;
			this.sign1 = 0x88;
			this.size = size;
			this.crc = crc;
		}
	}

	public static bool Encode(byte[] from, out string to)
	{
		to = "";
		// Empty input is refused and leaves to as an empty string.
		if (from.Length <= 0) return false;

		var ms = new MemoryStream();
		var hdr = new FlatedHdr((UInt32)from.Length, Func.CRCUpdate(0, from)); 
		ms.WriteStruct(hdr);

		if (!Func.DeflateStream(from, ms, true)) return false;

		ms.Position = 0;
		to = Convert.ToBase64String(ms.ToArray(), Base64FormattingOptions.InsertLineBreaks);
		return to != "";
	}

	public static bool Decode(string from, MemoryStream to)
	{
		byte[] buf = System.Convert.FromBase64String(from);
		int hs = Marshal.SizeOf(typeof(FlatedHdr));

		// Requires the header plus at least 3 bytes of compressed data.
		if (buf.Length < hs + 3) return false;
		GCHandle handle = GCHandle.Alloc(buf, GCHandleType.Pinned);
		var hdr = (FlatedHdr)Marshal.PtrToStructure(handle.AddrOfPinnedObject(), typeof(FlatedHdr));
		handle.Free();
		if (hdr.sign0 != 0x77 || hdr.sign1 != 0x88) return false;

		var ms = new MemoryStream(buf, hs, buf.Length - hs, false);
		if (!Func.InflateStream(ms, to, true)) return false;

		if ((uint)to.Length != hdr.size || hdr.crc != Func.CRCUpdate(0, to.ToArray())) return false;
		return true;
	}
}
}
