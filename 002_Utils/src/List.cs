/*
 * Reads and writes a UTF-16 list file whose first line is [FLDATA]. LoadFromFile trims each later
 * line, strips one quote from each end, and passes non-blank results to the callback. SaveToFile
 * asks its callback for entries 0, 1, 2 and so on until it returns null.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Runtime.CompilerServices;

using System.Text;

using System.Security;
using System.Security.Cryptography;

using System.Runtime.Remoting;
using System.Reflection.Emit;

using System.Xml.Serialization;

namespace Utils
{
public static class List
{
	public static ERetcode LoadFromFile(string filepath, Action<string> sp)
	{
		try
		{
			using (StreamReader sr = new StreamReader(filepath, System.Text.Encoding.Unicode))
			{
				{ //FLDATA
					// A missing or different first line throws into the catch, so the file is
					// reported as rc_BadFileList.
					if ("[FLDATA]" != sr.ReadLine()) throw new Exception();
				}

				string fpath;
				while ((fpath = sr.ReadLine()) != null)
				{
					fpath = fpath.Trim();
					if (fpath.StartsWith("\"")) fpath = fpath.Remove(0, 1);
					if (fpath.EndsWith("\"")) fpath = fpath.Remove(fpath.Length - 1, 1);
					if (fpath != "") sp(fpath);
				}
			}
		}
		catch { return ERetcode.rc_BadFileList; }
		
		return ERetcode.rc_Ok;
	}

	public static ERetcode SaveToFile(string filepath, Func<int, string> sp)
	{
		try
		{
			using (StreamWriter sw = new StreamWriter(filepath, false, System.Text.Encoding.Unicode))
			{
				{ //FLDATA
					sw.WriteLine("[FLDATA]");
				}

				int i = 0; string fpath;
				// The callback's null return is the only end marker; entries are written unquoted.
				while ((fpath = sp(i)) != null) { sw.WriteLine(fpath); ++i; }
			}
		}
		catch { return ERetcode.rc_WriteError; }

		return ERetcode.rc_Ok;
	}
}
}
