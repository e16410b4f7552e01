/*
 * Holds four page margins and saves them as indexed float values under one section and name, in
 * the order left, top, right, bottom at indices 0 to 3. Cloning copies all four.
 */
namespace Utils.Controls
{
	public class MarginItem : ItemBase
	{
		public decimal Left { get; set; }

		public decimal Top { get; set; }

		public decimal Right { get; set; }

		public decimal Bottom { get; set; }


		public override void SaveToIni(IniFile ini)
		{
			ini.SetFloat(Section, Name, Left,	0);
			ini.SetFloat(Section, Name, Top,	1);
			ini.SetFloat(Section, Name, Right,	2);
			ini.SetFloat(Section, Name, Bottom,	3);
		}

		public override ItemBase Clone()
		{
			var item = new MarginItem();
			item.Assign(this);
			return item;
		}

		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is MarginItem that)
			{
				Left	= that.Left;
				Top		= that.Top;
				Right	= that.Right;
				Bottom	= that.Bottom;
			}
		}
	}
}
