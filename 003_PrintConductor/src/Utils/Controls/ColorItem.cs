/*
 * Holds one colour setting that is saved as an unsigned integer under the item's section and name.
 * Cloning copies the base fields and the colour.
 */
using System.Windows.Media;

namespace Utils.Controls
{
	public class ColorItem : ItemBase
	{
		public Color SelectedColor { get; set; }

		public override void SaveToIni(IniFile ini)
		{
			ini.SetUInt(Section, Name, Func.ToUint(SelectedColor));
		}

		public override ItemBase Clone()
		{
			var item = new ColorItem();
			item.Assign(this);
			return item;
		}

		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			// Any other item type gets only the base fields copied.
			if (rhs is ColorItem that)
			{
				SelectedColor = that.SelectedColor;
			}
		}
	}
}
