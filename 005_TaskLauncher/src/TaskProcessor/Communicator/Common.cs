/*
 * Small settings classes for print layout (margins, a font, a text watermark and a multi-page
 * collage) that each copy themselves to and from an IniFile. Each class follows the same pattern:
 * FromIni creates a default instance and calls Get, Get reads every field with a fallback, Set
 * writes the same keys and positions, and Clone returns an independent copy. The classes nest: a
 * collage holds a watermark, which holds a font, and each level passes on an entry-name prefix.
 * Keys are built by joining the prefix and a suffix, so the caller's prefix decides which section
 * entries an instance reads.
 */
using System;
using System.Text;
using System.Drawing;
using Utils;

namespace TaskProcessor.Communicator
{
    /// <summary>
    /// Stores four decimal sides together in a single entry named prefix + "Margins", one side per
    /// position.
    /// </summary>
    public class Tp_Margins
    {
        public decimal left;
        public decimal top;
        public decimal right;
        public decimal bottom;

        /// <summary>
        /// Unlike the other classes, the caller supplies the fallback for each side, so each use
        /// can have its own default margins.
        /// </summary>
        public static Tp_Margins FromIni(IniFile ini, string section, string entryNamePrefix, decimal l, decimal t, decimal r, decimal b)
        {
            Tp_Margins margins = new Tp_Margins();
            margins.Get(ini, section, entryNamePrefix, l, t, r, b);
            return margins;
        }

        /// <summary>
        /// All four fields are decimals, so the copy shares nothing with the original.
        /// </summary>
        public Tp_Margins Clone()
        {
            return new Tp_Margins()
            {
                left = this.left,
                top = this.top,
                right = this.right,
                bottom = this.bottom,
            };
        }

        /// <summary>
        /// With the prefix "Page", all four sides come from the entry "PageMargins": left at
        /// position 0, top at 1, right at 2 and bottom at 3. Each position that cannot be read
        /// falls back to its own argument.
        /// </summary>
        public void Get(IniFile ini, string section, string entryNamePrefix, decimal l, decimal t, decimal r, decimal b)
        {
            string key = entryNamePrefix + "Margins";
            left   = ini.GetFloat(section, key, l, 0);
            top    = ini.GetFloat(section, key, t, 1);
            right  = ini.GetFloat(section, key, r, 2);
            bottom = ini.GetFloat(section, key, b, 3);
        }

        /// <summary>
        /// The positions match Get exactly, so reordering them in only one of the two methods would
        /// swap sides between what is saved and what is loaded.
        /// </summary>
        public void Set(IniFile ini, string section, string entryNamePrefix)
        {
            string key = entryNamePrefix + "Margins";
            ini.SetFloat(section, key, left, 0);
            ini.SetFloat(section, key, top, 1);
            ini.SetFloat(section, key, right, 2);
            ini.SetFloat(section, key, bottom, 3);
        }

    }

    /// <summary>
    /// Default field values match the fallbacks in Get, so a new Tp_Font and one read from an empty
    /// file hold the same values.
    /// </summary>
    public class Tp_Font
    {
        public string family     = "Consolas";
        public decimal size      = 11.0M;
        public int weight        = 400; // 400 is Normal, 700 is Bold
        /// <summary>
        /// Black's ARGB value is stored as the unsigned 0xFF000000, with the alpha byte at the top.
        /// </summary>
        public uint color        = (uint)Color.Black.ToArgb();
        public bool italic       = false;
        public bool underline    = false;

        /// <summary>
        /// Bold is reported only from weight 800 upward, so a weight of 700 read from the file
        /// gives false.
        /// </summary>
        public bool IsBold
        {
            get { return this.weight >= 800; }
        }

        /// <summary>
        /// Writes 800 for bold, which IsBold reads back as true, and 400 otherwise.
        /// </summary>
        internal void SetBold(bool bold)
        {
            this.weight = (bold ? 800 : 400);
        }

        public static Tp_Font FromIni(IniFile ini, string section, string entryNamePrefix)
        {
            Tp_Font font = new Tp_Font();
            font.Get(ini, section, entryNamePrefix);
            return font;
        }

        /// <summary>
        /// Each field is either a value type or a string, so the copy can be changed without
        /// affecting the original.
        /// </summary>
        public Tp_Font Clone()
        {
            return new Tp_Font()
            {
                family = this.family,
                size = this.size,
                weight = this.weight,
                italic = this.italic,
                underline = this.underline,
                color = this.color,
            };
        }

        /// <summary>
        /// All six values come from one entry, prefix + "Font", at positions 0 to 5 in the order
        /// family, size, weight, italic, underline, color. The fallbacks repeat the field
        /// initializers.
        /// </summary>
        public void Get(IniFile ini, string section, string entryNamePrefix)
        {
            string key = entryNamePrefix + "Font";
            family     = ini.GetString(section, key, "Consolas", 0);
            size       = ini.GetFloat(section, key, 11.0M, 1);
            weight     = ini.GetInt(section, key, 400, 2);
            italic     = ini.GetBool(section, key, false, 3);
            underline  = ini.GetBool(section, key, false, 4);
            color      = ini.GetUInt(section, key, (uint)System.Drawing.Color.Black.ToArgb(), 5);
        }

        public void Set(IniFile ini, string section, string entryNamePrefix)
        {
            string key = entryNamePrefix + "Font";
            ini.SetString(section, key, family, 0);
            ini.SetFloat (section, key, size, 1);
            ini.SetInt   (section, key, weight, 2);
            ini.SetBool  (section, key, italic, 3);
            ini.SetBool  (section, key, underline, 4);
            // The colour is written as eight hex digits, for example FF000000 for black.
            ini.SetUInt(section, key, color, 5, "{0:X8}");
        }
    }

    /// <summary>
    /// Watermark settings; the font is held by reference, and Clone copies it so two watermarks
    /// never share a font.
    /// </summary>
    public class Tp_PrintTextWatermark
    {
        public bool enabled        = false;
        public Tp_Font font        = new Tp_Font();
        public int rotationAngle   = 0;
        public Position horPos     = Position.center;
        public Position verPos     = Position.center;
        public int horOffset       = 0;
        public int verOffset       = 0;
        public bool ignoreHardMarginsOnPage = false;
        /// <summary>
        /// The empty string lasts only until Get runs, because Get replaces an empty template.
        /// </summary>
        public string template     = "";

        public static Tp_PrintTextWatermark FromIni(IniFile ini, string section, string entryNamePrefix)
        {
            Tp_PrintTextWatermark watermark = new Tp_PrintTextWatermark();
            watermark.Get(ini, section, entryNamePrefix);
            return watermark;
        }

        public Tp_PrintTextWatermark Clone()
        {
            return new Tp_PrintTextWatermark()
            {
                enabled = this.enabled,
                font = this.font.Clone(),
                rotationAngle = this.rotationAngle,
                horPos = this.horPos,
                verPos = this.verPos,
                horOffset = this.horOffset,
                verOffset = this.verOffset,
                ignoreHardMarginsOnPage = this.ignoreHardMarginsOnPage,
                template = this.template,
            };
        }

        /// <summary>
        /// Every entry except the font is read at position 0 of its own key. The font reads prefix
        /// + "Font" through the same prefix, so it sits beside these keys rather than under a
        /// deeper prefix.
        /// </summary>
        public void Get(IniFile ini, string section, string entryNamePrefix)
        {
            enabled = ini.GetBool(section, entryNamePrefix + "Enabled", false, 0);
            font.Get(ini, section, entryNamePrefix);
            rotationAngle = ini.GetInt(section, entryNamePrefix + "RotationAngle", 0, 0);
            // The stored integer is cast to Position without a range check, so a number that
            // matches no Position member is kept as it is.
            horPos = (Position)ini.GetInt(section, entryNamePrefix + "HorPos", (int)Position.center, 0);
            verPos = (Position)ini.GetInt(section, entryNamePrefix + "VerPos", (int)Position.center, 0);
            horOffset = ini.GetInt(section, entryNamePrefix + "HorOffset", 0, 0);
            verOffset = ini.GetInt(section, entryNamePrefix + "VerOffset", 0, 0);
            ignoreHardMarginsOnPage = ini.GetBool(section, entryNamePrefix + "IgnoreHardMarginsOnPage", false, 0);
            template = ini.GetString(section, entryNamePrefix + "Template", "", 0);
            // A missing or empty Template entry becomes "{srcfilepageno}", so after Get the
            // template is never empty.
            if(template.IsNullOrEmpty())
            {
                template = "{srcfilepageno}";
            }
        }

        /// <summary>
        /// The template is written back as it stands, including the substituted default if nothing
        /// was stored.
        /// </summary>
        public void Set(IniFile ini, string section, string entryNamePrefix)
        {
            ini.SetBool(section, entryNamePrefix + "Enabled", enabled, 0);
            font.Set(ini, section, entryNamePrefix);
            ini.SetInt(section, entryNamePrefix + "RotationAngle", rotationAngle, 0);
            ini.SetInt(section, entryNamePrefix + "HorPos", (int)horPos, 0);
            ini.SetInt(section, entryNamePrefix + "VerPos", (int)verPos, 0);
            ini.SetInt(section, entryNamePrefix + "HorOffset", horOffset, 0);
            ini.SetInt(section, entryNamePrefix + "VerOffset", verOffset, 0);
            ini.SetBool(section, entryNamePrefix + "IgnoreHardMarginsOnPage", ignoreHardMarginsOnPage, 0);
            ini.SetString(section, entryNamePrefix + "Template", template, 0);
        }
    }

    /// <summary>
    /// Settings for laying out several pages on one sheet. The defaults of 1 and 1 with a 0.5
    /// spacing apply whenever an entry is missing.
    /// </summary>
    public class Tp_PagesCollage
    {
        public bool enabled      = false;

        public int horPagesOnTheSheet = 1;
        public int verPagesOnTheSheet = 1;
        public decimal horSpace  = 0.5M;
        public decimal verSpace  = 0.5M;

        public bool   drawFrameRect = true;
        public uint frameRectColor = (uint)System.Drawing.Color.Black.ToArgb();

        public Tp_PrintTextWatermark printTextWatermark = new Tp_PrintTextWatermark();

        public static Tp_PagesCollage FromIni(IniFile ini, string section, string entryNamePrefix)
        {
            Tp_PagesCollage pagesCollage = new Tp_PagesCollage();
            pagesCollage.Get(ini, section, entryNamePrefix);
            return pagesCollage;
        }

        /// <summary>
        /// The watermark is cloned as well, and that in turn clones its font, so the copy shares no
        /// objects with the original.
        /// </summary>
        public Tp_PagesCollage Clone()
        {
            return new Tp_PagesCollage()
            {
                enabled = this.enabled,
                horPagesOnTheSheet = this.horPagesOnTheSheet,
                verPagesOnTheSheet = this.verPagesOnTheSheet,
                horSpace = this.horSpace,
                verSpace = this.verSpace,
                drawFrameRect = this.drawFrameRect,
                frameRectColor = this.frameRectColor,
                printTextWatermark = this.printTextWatermark.Clone(),
            };
        }

        /// <summary>
        /// The watermark gets the prefix plus "TextWatermark.". With the prefix "Collage.", its
        /// switch is read from "Collage.TextWatermark.Enabled" and its font from
        /// "Collage.TextWatermark.Font".
        /// </summary>
        public void Get(IniFile ini, string section, string entryNamePrefix)
        {
            enabled    = ini.GetBool(section, entryNamePrefix + "Enabled", false, 0);

            horPagesOnTheSheet = ini.GetInt(section, entryNamePrefix + "HorPagesOnTheSheet", 1, 0);
            verPagesOnTheSheet = ini.GetInt(section, entryNamePrefix + "VerPagesOnTheSheet", 1, 0);
            horSpace   = ini.GetFloat(section, entryNamePrefix + "HorSpace", 0.5M, 0);
            verSpace   = ini.GetFloat(section, entryNamePrefix + "VerSpace", 0.5M, 0);

            drawFrameRect  = ini.GetBool(section, entryNamePrefix + "DrawFrameRect", true, 0);
            frameRectColor = ini.GetUInt(section, entryNamePrefix + "FrameRectColor", (uint)System.Drawing.Color.Black.ToArgb(), 0);

            // Changing this suffix here without changing the one in Set would make saved watermark
            // settings unreadable.
            printTextWatermark.Get(ini, section, entryNamePrefix + "TextWatermark.");
        }

        public void Set(IniFile ini, string section, string entryNamePrefix)
        {
            ini.SetBool(section, entryNamePrefix + "Enabled", enabled, 0);

            ini.SetInt(section, entryNamePrefix + "HorPagesOnTheSheet", horPagesOnTheSheet, 0);
            ini.SetInt(section, entryNamePrefix + "VerPagesOnTheSheet", verPagesOnTheSheet, 0);
            ini.SetFloat(section, entryNamePrefix + "HorSpace", horSpace, 0);
            ini.SetFloat(section, entryNamePrefix + "VerSpace", verSpace, 0);

            ini.SetBool(section, entryNamePrefix + "DrawFrameRect", drawFrameRect, 0);
            // As with the font colour, the frame colour is written as eight hex digits, while Get
            // reads it with GetUInt.
            ini.SetUInt(section, entryNamePrefix + "FrameRectColor", frameRectColor, 0, "{0:X8}");

            printTextWatermark.Set(ini, section, entryNamePrefix + "TextWatermark.");
        }
    }
}
