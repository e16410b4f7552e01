/*
 * Holds a paper size with a unit and a visibility value. Only the paper size is saved, and cloning
 * copies all three.
 */
using System.Windows;

namespace Utils.Controls
{
	public class PaperSizeItem : ItemBase
	{
		public Paper.PD PaperSize { get; set; }

		public Measurement.Unit Unit { get; set; }

		public Visibility DefaultRbtVisibility { get; set; }


		public override void SaveToIni(IniFile ini)
		{
			// With no paper size set, nothing is written.
			PaperSize?.SetToIni(ini, Section, Name);
		}

		public override ItemBase Clone()
		{
			var item = new PaperSizeItem();
			item.Assign(this);
			return item;
		}

		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is PaperSizeItem that)
			{
				PaperSize			= that.PaperSize;
				Unit				= that.Unit;
				DefaultRbtVisibility= that.DefaultRbtVisibility;
			}
		}
	}
}
