using System.Globalization;

// The string holders and start-up calls of the obfuscated files. Nothing is decoded: each lookup
// returns a stable token made from its argument (the number as text), so that the writer and the
// reader of the same key agree; the start-up calls do nothing.
namespace qd23nVa2ECv42aGH5RM
{
	public static class WxUMarak6ii3JK1icmJ
	{
		public static void t4UCW99Wo8()
		{
		}

		public static string jF2CPSJuwa(int id)
		{
			return id.ToString(CultureInfo.InvariantCulture);
		}
	}
}

namespace VEwPd4aV1D6Mq6t4sPW
{
	public static class CfOKQnaAwTtEhKuMrwI
	{
		public static void YHd3QHuzk2ZJG()
		{
		}
	}
}

namespace Utils
{
	/// <summary>
	/// Holder of the hidden strings that AppSettings and FuzzyComparison read by number.
	/// </summary>
	public static class StringTable
	{
		public static string Get(int id)
		{
			return id.ToString(CultureInfo.InvariantCulture);
		}
	}
}
