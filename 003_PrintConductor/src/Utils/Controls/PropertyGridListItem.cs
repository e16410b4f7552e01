/*
 * Holds a nested property grid, its result INI and a title-making function. Saving stores the
 * result as a blob, and cloning gives the copy its own grid and result.
 */
using System;

namespace Utils.Controls
{
	public class PropertyGridListItem : ItemBase
	{
		public PropertyItemList SubGrid { get; set; }

		public IniFile Result { get; set; }

		public Func<IniFile, string> MakeTitle { get; set; }


		public override void SaveToIni(IniFile ini)
		{
			if (Result != null)
				ini.SetBlob(Section, Name, System.Text.Encoding.Unicode.GetBytes(Result.ToString()));
		}

		public override ItemBase Clone()
		{
			var item = new PropertyGridListItem();
			item.Assign(this);
			return item;
		}

		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is PropertyGridListItem that)
			{
				// The source's SubGrid must be non-null here, while MakeTitle stays shared.
				SubGrid		= that.SubGrid.Clone();
				Result		= that.Result?.Clone();
				MakeTitle	= that.MakeTitle;
			}
		}
	}
}
