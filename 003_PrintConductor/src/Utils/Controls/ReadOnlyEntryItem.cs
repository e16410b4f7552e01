/*
 * Holds a fixed INI entry with display text. Saving writes the entry into the item's section, and
 * cloning gives the copy its own entry object.
 */
using System.Windows;

namespace Utils.Controls
{
	public class ReadOnlyEntryItem : ItemBase
	{
		public IniFile.Entry Entry { get; set; }

		public string Text { get; set; }


		public override void SaveToIni(IniFile ini)
		{
			ini.SetEntry(Section, Entry);
		}

		public override ItemBase Clone()
		{
			var item = new ReadOnlyEntryItem();
			item.Assign(this);
			return item;
		}

		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is ReadOnlyEntryItem that)
			{
				// A fresh entry keeps the clone from sharing the source's entry.
				Entry = new IniFile.Entry();
				Entry.Assign(that.Entry);
				Text = that.Text;
			}
		}
	}
}
