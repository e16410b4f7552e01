/*
 * Describes one kind of printed page by size and colour. Name gives a translated label, using the
 * standard paper name when the size matches a known format. Key gives an untranslated label from
 * the raw numbers.
 */
using Utils;
using Utils.Localization;

namespace PrintConductor.Messages
{
	internal class PrintedPageKind
	{
		internal decimal width;
		internal decimal height;
		internal Measurement.Unit unit;
		internal bool isColor;
		internal int count;
		
		internal string Name()
		{
			// Width and height are looked up as pixels at 96 DPI, whatever the unit field holds.
			Paper.Format format = Paper.GetPaperFormatBySize(width, height, Measurement.Unit.Pixel, 96m);
			if (format > 0 && format != Paper.Format.Custom)
				return ColorName() + " " + (Paper.GetPaperByFormat(format)?.name ?? "?");
			// A custom or unmatched size falls back to the colour and the raw numbers, for example
			// "BW 816 x 1056".
			return string.Format("{0} {1} x {2}", ColorName(), width, height);
		}
		
		internal string Key
		{
			get
			{
				if (!isColor)
					return string.Format("BW {0} x {1}", width, height);
				return string.Format("Color {0} x {1}", width, height);
			}
		}
		
		private string ColorName()
		{
			if (!isColor)
				return T._("BW", "Means: BW page");
			return T._("Color", "Means: color page");
		}
	}
}
