/*
 * Loads a GNU gettext .mo catalogue into a dictionary keyed by (original string, context), and
 * GetString looks up translations in it. ImportFrom_MO reads the header, works out the file's byte
 * order from the magic number, and walks the two string tables entry by entry. For each entry it
 * uses ReadItemString to follow a (length, offset) pair to UTF-8 text.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Utils.Localization
{
	public class Localization
	{
		/// <summary>
		/// Header fields in the order they appear in the file. They are read raw and byte-swapped
		/// afterwards if needed.
		/// </summary>
		private struct MO_FILE_HEADER
		{
			public uint MAGIC;
			public uint REVISION;
			public uint NSTRINGS;
			public uint ORIG_TABLE_ADDR;
			public uint TRANSL_TABLE_ADDR;
			public uint HASHTABLE_SIZE;
			public uint HASHTABLE_ADDR;
		}

		private Dictionary<Tuple<string, string>, string> _translations;

		public bool ImportFrom_MO(string filepath)
		{
			FileStream moFile = null;
			try
			{
				// The table is cleared before the file is opened, so a failed import leaves it
				// empty or only partly filled.
				_translations.Clear();
				moFile = File.Open(filepath, FileMode.Open, FileAccess.Read);
				MO_FILE_HEADER moHeader = moFile.ReadStruct<MO_FILE_HEADER>();
				if ((moHeader.MAGIC != (uint)0x950412de) && (moHeader.MAGIC != (uint)0xde120495))
				{
					return (false);
				}
				// Read in host order, 0x950412de means the file matches the machine. On a
				// little-endian host a magic of 0xde120495 therefore sets reverseOrder, and every
				// later number gets swapped.
				bool reverseOrder = BitConverter.IsLittleEndian != (moHeader.MAGIC == (uint)0x950412de);
				if (reverseOrder)
				{
					moHeader.NSTRINGS = moHeader.NSTRINGS.Swab();
					moHeader.ORIG_TABLE_ADDR = moHeader.ORIG_TABLE_ADDR.Swab();
					moHeader.TRANSL_TABLE_ADDR = moHeader.TRANSL_TABLE_ADDR.Swab();
					moHeader.HASHTABLE_SIZE = moHeader.HASHTABLE_SIZE.Swab();
					moHeader.HASHTABLE_ADDR = moHeader.HASHTABLE_ADDR.Swab();
				}
				for (int i = 0; i < moHeader.NSTRINGS; i++)
				{
					// Each table entry is two 32-bit values, length then offset, so entry 3 starts
					// 24 bytes past the table address.
					long origItemTablePos = moHeader.ORIG_TABLE_ADDR + i * 4 * 2;
					long translItemTablePos = moHeader.TRANSL_TABLE_ADDR + i * 4 * 2;
					string origStr;
					string translStr;
					// An entry is skipped if either string cannot be read or is empty, which
					// includes the catalogue header with its empty original string.
					if (ReadItemString(origItemTablePos, out origStr, moFile, reverseOrder) && ReadItemString(translItemTablePos, out translStr, moFile, reverseOrder))
					{
						string context = "";
						List<string> items = origStr.Split((char)4).ToList<string>();
						if (items.Count > 1)
						{
							context = items[0];
							origStr = items[1];
						}

						// A repeated key overwrites the earlier translation.
						_translations[new Tuple<string, string>(origStr, context)] = translStr;
					}
				}
				return (true);
			}
			catch
			{
			}
			finally
			{
				moFile?.Close();
			}

			return (false);
		}

		public string GetString(string text, string context = "")
		{
			string result;

			// The match must be exact on both text and context. If no match is found, the original
			// text is returned unchanged.
			if (_translations.TryGetValue(new Tuple<string, string>(text, context), out result))
			{
				return (result);
			}

			return (text);
		}

		public Localization()
		{
			_translations = new Dictionary<Tuple<string, string>, string>();
		}

		private static bool ReadItemString(long pos, out string s, FileStream moFile, bool reverseOrder)
		{
			s = "";
			uint len = 0;
			uint offset = 0;
			// A zero length is rejected before the offset is used, so ReadItemString fails for
			// empty strings.
			if (moFile.SetPos(pos) && moFile.ReadUInt32(ref len) && moFile.ReadUInt32(ref offset) && (len > 0))
			{
				if (reverseOrder)
				{
					len = len.Swab();
					offset = offset.Swab();
				}

				if (moFile.SetPos(offset))
				{
					s = moFile.ReadUtf8String((int)len);
					return (!s.IsNullOrEmpty());
				}
			}

			return (false);
		}
	}
}
