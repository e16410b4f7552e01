/*
 * Holds the print options for fonts, text watermarks and multi-page sheet layouts, and moves them
 * to and from an IniFile. Each class gets its defaults from its constructor. Get overwrites every
 * field from the file, and Set writes the same keys back. A static FromIni builds a default object
 * and then calls Get on it. Entry names are an entryNamePrefix joined to a fixed suffix, so nested
 * objects share the caller's section and write under an extended prefix. Clone makes deep copies
 * down to the font, so edits to a copy leave the source unchanged.
 */
using Utils;

namespace TaskProcessor.Communicator
{
	/// <summary>
	/// Font settings for printed text, stored as a single entry whose six values are addressed by
	/// index.
	/// </summary>
	public class Tp_Font
	{
		public string family;
		public decimal size;
		public int weight;
		public bool italic;
		public bool underline;
		public uint color;

		/// <summary>
		/// Any weight of 800 or more counts as bold, so a weight of 700 read from the file reports
		/// false.
		/// </summary>
		public bool IsBold
		{
			get { return weight >= 800; }
		}

		/// <summary>
		/// Sets only the two weights this class uses, so SetBold(true) followed by IsBold gives
		/// true.
		/// </summary>
		internal void SetBold(bool a)
		{
			weight = a ? 800 : 400;
		}

		static public Tp_Font FromIni(IniFile ini, string section, string entryNamePrefix)
		{
			Tp_Font ret = new Tp_Font();
			ret.Get(ini, section, entryNamePrefix); 
			return ret;
		}

		/// <summary>
		/// Strings are immutable, so copying every field by value yields an independent copy.
		/// </summary>
		public Tp_Font Clone()
		{
			return new Tp_Font() {family = this.family, size = this.size, weight = this.weight, italic = this.italic,
			underline = this.underline, color = this.color};
		}
		
		/// <summary>
		/// These defaults match the fallbacks in Get, so a missing entry leaves a new font as
		/// constructed.
		/// </summary>
		public Tp_Font()
		{
			family = (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(88266));
			size = (11.0m);
			weight = (400);
			color = (0xFF000000);
		}
		/// <summary>
		/// All six values come from one entry name, distinguished by index 0 to 5. Set uses the
		/// same suffix and indexes, so Set followed by Get restores each field.
		/// </summary>
		public void Get(IniFile ini, string section, string entryNamePrefix)
		{
			string entryName = entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(28274));
			family = ini.GetString(section, entryName, (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(88266)), (0));
			size = ini.GetFloat(section, entryName, (11.0m), (1));
			weight = ini.GetInt(section, entryName, (400), (2));
			italic = ini.GetBool(section, entryName, (false), (3));
			underline = ini.GetBool(section, entryName, (false), (4));
			color = ini.GetUInt(section, entryName, (0xFF000000), (5));
			return;
		}

		/// <summary>
		/// The suffix and the indexes mirror Get. Changing either here without changing Get breaks
		/// reading back.
		/// </summary>
		public void Set(IniFile ini, string section, string entryNamePrefix)
		{
			string entryName = entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(28274));
			ini.SetString(section, entryName, family, (0));
			ini.SetFloat(section, entryName, size, (1));
			ini.SetInt(section, entryName, weight, (2), null);
			ini.SetBool(section, entryName, italic, (3));
			ini.SetBool(section, entryName, underline, (4));
			ini.SetUInt(section, entryName, color, 5, (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(61788)));
			return;
		}
	}

	/// <summary>
	/// A text stamp printed on a page with a font, angle, anchor positions and offsets. It is
	/// nested inside Tp_PagesCollage.
	/// </summary>
	public class Tp_PrintTextWatermark
	{
		public bool enabled;
		public Tp_Font font;
		public int rotationAngle;
		public Position horPos;
		public Position verPos;
		public string template;
		public int horOffset;
		public int verOffset;
		public bool ignoreHardMarginsOnPage;
		static public Tp_PrintTextWatermark FromIni(IniFile ini, string section, string entryNamePrefix)
		{
			Tp_PrintTextWatermark ret = new Tp_PrintTextWatermark();
			ret.Get(ini, section, entryNamePrefix);
			return ret;
		}
		/// <summary>
		/// The font is cloned rather than shared, so restyling the copy does not change the
		/// original.
		/// </summary>
		public Tp_PrintTextWatermark Clone()
		{
			return new Tp_PrintTextWatermark() {enabled = this.enabled, font = this.font.Clone(), rotationAngle = this.rotationAngle, 
				horPos = this.horPos, verPos = this.verPos, horOffset = this.horOffset, verOffset = this.verOffset,
				ignoreHardMarginsOnPage = this.ignoreHardMarginsOnPage, template = this.template};
		}
		
		/// <summary>
		/// The font is created here because Get, Set and Clone call into it without a null check.
		/// </summary>
		public Tp_PrintTextWatermark()
		{
			font = new Tp_Font();
			horPos = Position.super;
			verPos = Position.super;
			template = "";
		}
		/// <summary>
		/// Each setting has its own suffixed key at index 0. The font is then read from the same
		/// prefix with its own suffix appended.
		/// </summary>
		public void Get(IniFile ini, string section, string entryNamePrefix)
		{
			enabled = ini.GetBool(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(24894)), false, 0);
			font.Get(ini, section, entryNamePrefix);
			rotationAngle = ini.GetInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(86426)), 0, 0);
			// The stored integer is cast straight to Position with no range check, so an
			// out-of-range number gives an undefined enum value.
			horPos = (Position)ini.GetInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(88286)), 1, 0);
			verPos = (Position)ini.GetInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(88302)), 1, 0);
			horOffset = ini.GetInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(24710)), 0, 0);
			verOffset = ini.GetInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(24770)), 0, 0);
			ignoreHardMarginsOnPage = ini.GetBool(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(86376)), false, 0);
			template = ini.GetString(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(88318)), "", 0);
			// A template that is missing or stored empty is replaced by a built-in value, so after
			// Get the template is never empty.
			if(template.IsNullOrEmpty())
			{
				template = (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(88338));
			}
		}

		/// <summary>
		/// The template is written as it stands, so an empty template is saved empty and replaced
		/// again on the next Get.
		/// </summary>
		public void Set(IniFile ini, string section, string entryNamePrefix)
		{
			ini.SetBool(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(24894)), enabled, (0));
			font.Set(ini, section, entryNamePrefix);
			ini.SetInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(86426)), rotationAngle, (0), null);
			ini.SetInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(88286)), (int)horPos, (0), null);
			ini.SetInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(88302)), (int)verPos, (0), null);
			ini.SetInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(24710)), horOffset, (0), null);
			ini.SetInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(24770)), verOffset, (0), null);
			ini.SetBool(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(86376)), ignoreHardMarginsOnPage, (0));
			ini.SetString(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(88318)), template, (0));
		}
	}

	/// <summary>
	/// Arranges several pages on one sheet in a grid with spacing and an optional frame, plus a
	/// watermark.
	/// </summary>
	public class Tp_PagesCollage
	{
		public bool enabled;
		public int horPagesOnTheSheet;
		public int verPagesOnTheSheet;
		public decimal horSpace;
		public decimal verSpace;
		public bool drawFrameRect;
		public uint frameRectColor;
		public Tp_PrintTextWatermark printTextWatermark;
		static public Tp_PagesCollage FromIni(IniFile ini, string section, string entryNamePrefix)
		{
			Tp_PagesCollage ret = new Tp_PagesCollage();
			ret.Get(ini, section, entryNamePrefix);
			return ret;
		}
		/// <summary>
		/// The watermark is cloned deeply, which also clones its font.
		/// </summary>
		public Tp_PagesCollage Clone()
		{
			return new Tp_PagesCollage() {enabled = this.enabled, horPagesOnTheSheet = this.horPagesOnTheSheet, verPagesOnTheSheet = this.verPagesOnTheSheet, horSpace = this.horSpace, verSpace = this.verSpace,
				drawFrameRect = this.drawFrameRect, frameRectColor = this.frameRectColor, printTextWatermark = this.printTextWatermark.Clone()};
		}

		/// <summary>
		/// A 1 by 1 grid is the default, matching the fallbacks in Get for a missing file entry.
		/// </summary>
		public Tp_PagesCollage()
		{
			horPagesOnTheSheet = 1;
			verPagesOnTheSheet = 1;
			horSpace = 0.5m;
			verSpace = 0.5m;
			drawFrameRect = true;
			frameRectColor = 0xFF000000;
			printTextWatermark = new Tp_PrintTextWatermark();
		}

		/// <summary>
		/// The grid counts are read as stored, with no check that they are positive.
		/// </summary>
		public void Get(IniFile ini, string section, string entryNamePrefix)
		{
			enabled = ini.GetBool(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(24894)), false, 0);
			horPagesOnTheSheet = ini.GetInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(83854)), 1, 0);
			verPagesOnTheSheet = ini.GetInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(83956)), 1, 0);
			horSpace = ini.GetFloat(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84054)), 0.5m, 0);
			verSpace = ini.GetFloat(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84110)), 0.5m, 0);
			drawFrameRect = ini.GetBool(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84162)), true, 0);
			frameRectColor = ini.GetUInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84240)), 0xFF000000, 0);
			// The watermark reads under this prefix plus an extra suffix, so its font key becomes
			// prefix, watermark suffix and font suffix in turn.
			printTextWatermark.Get(ini, section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84298)));
		}
		
		public void Set(IniFile ini, string section, string entryNamePrefix)
		{
			ini.SetBool(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(24894)), enabled, (0));
			ini.SetInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(83854)), horPagesOnTheSheet, (0), null);
			ini.SetInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(83956)), verPagesOnTheSheet, (0), null);
			ini.SetFloat(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84054)), horSpace, (0));
			ini.SetFloat(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84110)), verSpace, (0));

			ini.SetBool(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84162)), drawFrameRect, (0));
			ini.SetUInt(section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84240)), frameRectColor, 0, (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(61788)));
			
			// This must use the same extra suffix as Get, or the watermark written here will not
			// be found when read.
			printTextWatermark.Set(ini, section, entryNamePrefix + (qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84298)));
		}
	}
}
