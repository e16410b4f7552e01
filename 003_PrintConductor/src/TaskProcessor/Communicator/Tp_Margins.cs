/*
 * Holds four decimal page margins and reads or writes them as one ini entry named by the prefix
 * plus "_margin". Each side is kept at a fixed index within that entry: 0 for left, 1 for top, 2
 * for right, 3 for bottom. FromIni builds a fresh instance and fills it through Get. Clone copies
 * all four values into a new object.
 */
using Utils;

namespace TaskProcessor.Communicator
{
public class Tp_Margins
{
	public decimal left = 0.0m;
	public decimal top = 0.0m;
	public decimal right = 0.0m;
	public decimal bottom = 0.0m;
	
	public static Tp_Margins FromIni(IniFile ini, string section, string entryNamePrefix
		, decimal l, decimal t, decimal r, decimal b)
	{
		Tp_Margins Result = new Tp_Margins();
		Result.Get(ini, section, entryNamePrefix, l, t, r, b);
		return(Result);
	}
	
	public Tp_Margins Clone()
	{
		return(new Tp_Margins(){left = this.left, top = this.top, right = this.right, bottom = this.bottom});
	}
	
	public void Get(IniFile ini, string section, string entryNamePrefix, decimal l, decimal t
		, decimal r, decimal b)
	{
		// For the prefix "page" the entry is "page_margin", and Set writes to the same indices
		// that Get reads, so the two round-trip.
		string eNP = entryNamePrefix + "_margin";
		left = ini.GetFloat(section, eNP, l, 0);
		top = ini.GetFloat(section, eNP, t, 1);
		right = ini.GetFloat(section, eNP, r, 2);
		bottom = ini.GetFloat(section, eNP, b, 3);
	}
	
	public void Set(IniFile ini, string section, string entryNamePrefix)
	{
		string eNP = entryNamePrefix + "_margin";
		ini.SetFloat(section, eNP, left, 0);
		ini.SetFloat(section, eNP, top, 1);
		ini.SetFloat(section, eNP, right, 2);
		ini.SetFloat(section, eNP, bottom, 3);
	}
}
}
