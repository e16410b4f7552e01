/*
 * Holds a font choice and saves it as six indexed values under one section and name: family, size,
 * weight, italic, underline and text colour. Cloning copies every field.
 */
using System.Windows.Media;

namespace Utils.Controls
{
	public class FontPickerItem : ItemBase
	{
		public string Family { get; set; }
		public decimal Size { get; set; }
		public bool Bold { get; set; }
		public bool Italic { get; set; }
		public bool Underline { get; set; }
		public SolidColorBrush TextColor { get; set; }


		public override void SaveToIni(IniFile ini)
		{
			ini.SetString(Section,	Name,	Family,		0);
			ini.SetFloat(Section,	Name,	Size,		1);
			// Bold is stored as a weight, 800 when set and 400 otherwise.
			ini.SetInt(Section,		Name,	Bold ? 800 : 400,	2);
			ini.SetBool(Section,	Name,	Italic,		3);
			ini.SetBool(Section,	Name,	Underline,	4);

			// TextColor must be set before saving, since its Color is read here.
			ini.SetUInt(Section, Name,	Func.ToUint(TextColor.Color),	5);
		}

		public override ItemBase Clone()
		{
			var item = new FontPickerItem();
			item.Assign(this);
			return item;
		}

		protected override void Assign(ItemBase rhs)
		{
			base.Assign(rhs);
			if (rhs is FontPickerItem that)
			{
				Family		= that.Family;
				Size		= that.Size;
				Bold		= that.Bold;
				Italic		= that.Italic;
				Underline	= that.Underline;
				// The clone shares the same brush object as the source.
				TextColor	= that.TextColor;
			}
		}
	}
}
