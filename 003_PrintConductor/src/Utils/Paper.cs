/*
 * Catalogues standard paper sizes in inches and converts between a Format value, a display name, a
 * size and a settings entry. The static table pd is the single lookup source for GetPaperByFormat
 * and GetPaperByName, and every PD constructor, string parser and ini reader resolves named sizes
 * through them. Default, Custom and Unknown are never in the table: Default and Unknown carry -1
 * sizes, while Custom carries caller-supplied inches. Strings use the form "Custom:W x H" for
 * custom sizes, and ini entries hold three values: name, width, height.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Utils
{
    public class Paper
    {
        /// <summary>
        /// Members up to ArchE3 take implicit values starting at A0 = 0 and appear in the table in
        /// this same order. The three special members get explicit values so they stay apart from
        /// that sequence.
        /// </summary>
        public enum Format
        {
            A0, A1, A2, A3, A4, A5, A6, A7, A8, A9, A10, B0, B1, B2, B3, B4, B5, B6, B7, B8, B9, B10,
            Letter, Tabloid, ANSI_C, ANSI_D, ANSI_E, Legal, Statement, Executive, Folio, Quarto, Note,
            Envelope9, Envelope10, Envelope11, Envelope12, Envelope14, Envelope16, EnvelopeDL,
            EnvelopeC3, EnvelopeC4, EnvelopeC5, EnvelopeC6, EnvelopeC65, EnvelopeB4, EnvelopeB5, EnvelopeB6,
            EnvelopePersonal, EnvelopeMonarch, ArchA, ArchB, ArchC, ArchD, ArchE, ArchE1, ArchE2, ArchE3,

            Custom = 1024, Unknown = -1, Default = -2
        };

        /// <summary>
        /// Mutable paper description: a Format, a name and portrait width and height in inches,
        /// with -1 meaning no size.
        /// </summary>
        public class PD
        {
            public Format format;
            public string name;
            public decimal inchX;
            public decimal inchY;

            /// <summary>
            /// Stores the four values as given without a table lookup, so the name can differ from
            /// the table's.
            /// </summary>
            public PD(Format format, string name, decimal inchX, decimal inchY)
            {
                this.format = format;
                this.name = name;
                this.inchX = inchX;
                this.inchY = inchY;
            }

            /// <summary>
            /// Default gives the -1 placeholder, and Custom takes the passed sizes, which default
            /// to -1. Any other format is copied from the table, and a format missing from it
            /// (Unknown) becomes Unknown.
            /// </summary>
            public PD(Format p_format, decimal p_inchX = -1m, decimal p_inchY = -1m)
            {
                if (p_format == Format.Default)
                {
                    SetDefault();
                }
                else if (p_format == Format.Custom)
                {
                    format = Format.Custom;
                    name = "Custom";
                    inchX = p_inchX;
                    inchY = p_inchY;
                }
                else
                {
                    PD p_pd = Paper.GetPaperByFormat(p_format);
                    if (p_pd != null)
                    {
                        Assign(p_pd);
                    }
                    else
                    {
                        SetUnknown();
                    }
                }
            }

            /// <summary>
            /// Matching is case-insensitive, so "default" and "CUSTOM:" are recognised; the custom
            /// marker needs its colon, yet the stored name is "Custom". p_name must not be null
            /// because Equals is called on it.
            /// </summary>
            public PD(string p_name, decimal p_inchX = -1m, decimal p_inchY = -1m)
            {
                if (p_name.Equals("Default", StringComparison.InvariantCultureIgnoreCase))
                {
                    SetDefault();
                }
                else if (p_name.Equals("Custom:", StringComparison.InvariantCultureIgnoreCase))
                {
                    format = Format.Custom;
                    name = "Custom";
                    inchX = p_inchX;
                    inchY = p_inchY;
                }
                else
                {
                    PD p_pd = Paper.GetPaperByName(p_name);
                    if (p_pd != null)
                    {
                        Assign(p_pd);
                    }
                    else
                    {
                        SetUnknown();
                    }
                }
            }

            public PD()
            {
                SetDefault();
            }

            /// <summary>
            /// Field-by-field copy, so a table entry is not shared or changed by later edits to
            /// this object.
            /// </summary>
            public void Assign(PD rhs)
            {
                format = rhs.format;
                name = rhs.name;
                inchX = rhs.inchX;
                inchY = rhs.inchY;
            }

            public void SetDefault()
            {
                format = Format.Default;
                name = "Default";
                inchX = -1m;
                inchY = -1m;
            }

            public void SetUnknown()
            {
                format = Format.Unknown;
                name = "Unknown";
                inchX = -1m;
                inchY = -1m;
            }

            /// <summary>
            /// Returns an independent copy; the table entries are shared objects, so callers should
            /// clone before changing one.
            /// </summary>
            public PD Clone()
            {
                return new PD(format, name, inchX, inchY);
            }

            /// <summary>
            /// Delegates to MakeString, so a custom 8.5m by 11m paper prints as "Custom:8.5 x 11"
            /// and an Unknown one as an empty string.
            /// </summary>
            public override string ToString()
            {
                return Paper.MakeString(format, inchX, inchY);
            }

            public static PD FromIni(IniFile ini, string section, string entryName, string defFormatName)
            {
                PD pd = new PD();
                pd.GetFromIni(ini, section, entryName, defFormatName);
                return pd;
            }
            /// <summary>
            /// Reads the three-value layout written by SetToIni. An entry missing or with fewer
            /// than three values falls back to the paper named by defFormatName, which becomes
            /// Unknown if that name is not recognised.
            /// </summary>
            public void GetFromIni(IniFile ini, string section, string entryName, string defFormatName)
            {
                PD defPD = new PD(defFormatName, -1, -1);
                var entry = ini.GetEntry(section, entryName);
                if (entry != null && entry.values.Count >= 3)
                {
                    // Value 0 holds the paper name; the default's name is the fallback if it
                    // cannot be read.
                    name = ini.GetString(section, entryName, defPD.name, 0);

                    if (name.Equals("Default", StringComparison.InvariantCultureIgnoreCase))
                    {
                        SetDefault();
                    }
                    else
                    {
                        PD p_pd = Paper.GetPaperByName(name);

                        if (p_pd != null)
                        {
                            Assign(p_pd);
                        }
                        else
                        {
                            // Any name not in the table, including "Custom" or "Unknown", is
                            // treated as a custom size read from values 1 and 2.
                            format = Format.Custom;
                            name = "Custom";
                            inchX = ini.GetFloat(section, entryName, defPD.inchX, 1);
                            inchY = ini.GetFloat(section, entryName, defPD.inchY, 2);
                        }
                    }
                }
                else
                {
                    Assign(defPD);
                }
            }
            /// <summary>
            /// Writes name, width and height at indexes 0, 1 and 2, the layout GetFromIni expects.
            /// </summary>
            public void SetToIni(IniFile ini, string section, string entryName)
            {
                ini.SetString(section, entryName, name, 0);
                ini.SetFloat(section, entryName, inchX, 1);
                ini.SetFloat(section, entryName, inchY, 2);
            }

        }

        /// <summary>
        /// Sizes are in inches with width not larger than height; orientation is handled by the
        /// size matcher. Letter and Note share 8.5 x 11, so a size search reaches Letter first.
        /// </summary>
        public static readonly PD[] pd =
        {
            new PD(Format.A0,   "A0",   33.11m, 46.81m),
            new PD(Format.A1,   "A1",   23.39m, 33.11m),
            new PD(Format.A2,   "A2",   16.54m, 23.39m),
            new PD(Format.A3,   "A3",   11.69m, 16.54m),
            new PD(Format.A4,   "A4",   8.27m, 11.69m),
            new PD(Format.A5,   "A5",   5.83m, 8.27m),
            new PD(Format.A6,   "A6",   4.13m, 5.83m),
            new PD(Format.A7,   "A7",   2.91m, 4.13m),
            new PD(Format.A8,   "A8",   2.05m, 2.91m),
            new PD(Format.A9,   "A9",   1.46m, 2.05m),
            new PD(Format.A10,  "A10",  1.02m, 1.46m),

            new PD(Format.B0,   "B0",   39.4m, 55.7m),
            new PD(Format.B1,   "B1",   27.8m, 39.4m),
            new PD(Format.B2,   "B2",   19.7m, 27.8m),
            new PD(Format.B3,   "B3",   13.9m, 19.7m),
            new PD(Format.B4,   "B4",   9.8m, 13.9m),
            new PD(Format.B5,   "B5",   6.9m, 9.8m),
            new PD(Format.B6,   "B6",   4.9m, 6.9m),
            new PD(Format.B7,   "B7",   3.5m, 4.9m),
            new PD(Format.B8,   "B8",   2.4m, 3.5m),
            new PD(Format.B9,   "B9",   1.7m, 2.4m),
            new PD(Format.B10,  "B10",  1.2m, 1.7m),

            new PD(Format.Letter,   "Letter",   8.5m, 11.0m),
            new PD(Format.Tabloid,  "Tabloid",  11.0m, 17.0m),

            new PD(Format.ANSI_C,   "ANSI C",   17.0m, 22.0m),
            new PD(Format.ANSI_D,   "ANSI D",   22.0m, 34.0m),
            new PD(Format.ANSI_E,   "ANSI E",   34.0m, 44.0m),

            new PD(Format.Legal,    "Legal",    8.5m, 14.0m),
            new PD(Format.Statement,"Statement",5.5m, 8.5m),
            new PD(Format.Executive,"Executive",7.25m, 10.5m),
            new PD(Format.Folio,    "Folio",    8.5m, 13.0m),


            new PD(Format.Quarto,   "Quarto",   8.0m, 10.0m),
            new PD(Format.Note,     "Note",     8.5m, 11.0m),

            new PD(Format.Envelope9,    "#9 Envelope",  3.875m, 8.875m),
            new PD(Format.Envelope10,   "#10 Envelope", 4.125m, 9.50m),
            new PD(Format.Envelope11,   "#11 Envelope", 4.5m,   10.375m),
            new PD(Format.Envelope12,   "#12 Envelope", 4.75m,  11.0m),


            new PD(Format.Envelope14,   "#14 Envelope", 5.0m,  11.5m),
            new PD(Format.Envelope16,   "#16 Envelope", 6.0m,  12.0m),

            new PD(Format.EnvelopeDL,   "DL Envelope",  4.33m,  8.66m),
            new PD(Format.EnvelopeC3,   "C3 Envelope",  12.76m, 18.3m),
            new PD(Format.EnvelopeC4,   "C4 Envelope",  9.2m,   12.76m),
            new PD(Format.EnvelopeC5,   "C5 Envelope",  6.38m,  9.2m),
            new PD(Format.EnvelopeC6,   "C6 Envelope",  4.49m,  6.38m),
            new PD(Format.EnvelopeC65,  "C65 Envelope", 4.49m,  9.2m),

            new PD(Format.EnvelopeB4,   "B4 Envelope",  9.84m,  13.9m),
            new PD(Format.EnvelopeB5,   "B5 Envelope",  6.93m,  9.84m),
            new PD(Format.EnvelopeB6,   "B6 Envelope",  4.92m,  6.93m),

            new PD(Format.EnvelopePersonal,   "Personal Envelope", 3.63m,  6.5m),
            new PD(Format.EnvelopeMonarch,    "Monarch Envelope", 3.875m,  7.5m),

            new PD(Format.ArchA, "Arch A", 9,  12),
            new PD(Format.ArchB, "Arch B", 12,  18),
            new PD(Format.ArchC, "Arch C", 18,  24),
            new PD(Format.ArchD, "Arch D", 24,  36),
            new PD(Format.ArchE, "Arch E", 36,  48),
            new PD(Format.ArchE1, "Arch E1", 30,  42),
            new PD(Format.ArchE2, "Arch E2", 26,  38),
            new PD(Format.ArchE3, "Arch E3", 27,  39),
        };
        
        /// <summary>
        /// Linear search over a list copy of the table; returns null when no entry matches, e.g.
        /// for Custom or Default.
        /// </summary>
        public static PD GetPaperByFormat(Format format)
        {
            return pd.ToList().Find(x => x.format == format);
        }
        /// <summary>
        /// Case-insensitive name match, so "a4" finds A4; returns null for unknown names.
        /// </summary>
        public static PD GetPaperByName(string name)
        {
            return pd.ToList().Find(x => x.name.Equals(name, StringComparison.InvariantCultureIgnoreCase));
        }

        /// <summary>
        /// Letter is chosen only when both measurement-system queries report US; any other
        /// combination yields A4.
        /// </summary>
        public static PD GetDefaultPaperForRegion()
        {
            bool isUSStd = Win32.IsUSMeasurementSystem(false);
            bool isUSPrint = Win32.IsUSMeasurementSystem(true);
            return GetPaperByFormat(isUSStd && isUSPrint ? Format.Letter : Format.A4);
        }
        /// <summary>
        /// Non-inch sizes are converted to inches first, using dpi where the unit needs it. Each
        /// table entry is tried in both orientations, so a landscape 11.69 x 8.27 can match A4. The
        /// first hit in table order wins, and Custom is returned when nothing matches.
        /// </summary>
        public static Format GetPaperFormatBySize(decimal width, decimal height, Measurement.Unit unit = Measurement.Unit.Inch, decimal dpi = 96)
        {
            if(unit != Measurement.Unit.Inch)
            {
                width = Measurement.Convert(dpi, unit, width, Measurement.Unit.Inch);
                height = Measurement.Convert(dpi, unit, height, Measurement.Unit.Inch);
            }

            // Tolerance grows with the larger side; e.g. 8.5 x 11 has max 11, which falls in the
            // 0.08 inch band.
            decimal epsInch = GetToleranceInch(width, height);
            foreach (PD check in pd)
            {
                if ((FuzzyComparison.Equals(width, check.inchX, epsInch) && FuzzyComparison.Equals(height, check.inchY, epsInch)) ||
                    (FuzzyComparison.Equals(width, check.inchY, epsInch) && FuzzyComparison.Equals(height, check.inchX, epsInch)))
                {
                    return check.format;
                }
            }
            return Format.Custom;
        }

        /// <summary>
        /// Custom strings yield a new PD whose name keeps the "Custom:" text. An unparsable string
        /// falls back to defFormat, which returns null if defFormat is not in the table.
        /// </summary>
        public static PD PDFromString(string from, Format defFormat)
        {
            decimal width = 0, height = 0;
            Format format = ParseString(from, ref width, ref height, "Custom:");

            if (format == Format.Custom)
            {
                return new PD(format, "Custom:", width, height);
            }
            return GetPaperByFormat(format == Format.Unknown ? defFormat : format);
        }
        /// <summary>
        /// Returns the format and fills width and height in inches. Unknown always leaves both at
        /// -1.
        /// </summary>
        public static Format ParseString(string from, ref decimal width, ref decimal height, string suffix = "Custom:")
        {
            Format format = Format.Unknown;

            if (!from.IsNullOrEmpty())
            {
                // The prefix test is case-insensitive; the remainder is split on " x " and must
                // give exactly two numbers.
                if (from.StartsWith(suffix, StringComparison.InvariantCultureIgnoreCase))
                {
                    from = from.Substring(suffix.Length);
                    List<dynamic> scan = from.Scan(" x ");
                    if (scan.Count == 2)
                    {
                        width = scan[0];
                        height = scan[1];
                        // Both sides must lie strictly between 0 and 2048 inches. For "Custom:0 x
                        // 5", width and height are first set to 0 and 5, the format stays Unknown,
                        // and both are then reset to -1 below.
                        if (width > 0m && width < 2048 && height > 0m && height < 2048)
                        {
                            format = Format.Custom;
                        }
                    }
                }
                else
                {
                    // Anything without the prefix must be an exact table name, ignoring case, and
                    // takes the table's size.
                    PD pp = GetPaperByName(from);
                    if (pp != null)
                    {
                        format = pp.format;
                        width = pp.inchX;
                        height = pp.inchY;
                    }
                }
            }
            if (format == Format.Unknown)
            {
                width = height = -1;
            }
            return format;
        }
        /// <summary>
        /// Inverse of ParseString: Unknown gives "", Default gives "Default", Custom joins suffix,
        /// width, " x " and height, and table formats give their name. The decimals use the current
        /// culture, so the separator can vary.
        /// </summary>
        public static string MakeString(Format format, decimal width = 0, decimal height = 0, string suffix = "Custom:")
        {
            if (format == Format.Unknown)
            {
                return "";
            }
            else if (format == Format.Default)
            {
                return "Default";
            }
            else if (format == Format.Custom)
            {
                return suffix + width.ToString() + " x " + height.ToString();
            }
            PD pp = GetPaperByFormat(format);
            return pp != null ? pp.name : "";
        }
        /// <summary>
        /// Three bands on the larger side: below 5.9 inches 0.06, below 23.6 inches 0.08, otherwise
        /// 0.12. For example, 2 x 3 gets 0.06 and 24 x 36 gets 0.12.
        /// </summary>
        public static decimal GetToleranceInch(decimal width, decimal height)
        {
            decimal max = Math.Max(width, height);
            if (max < 5.9m)
            {
                return 0.06m;
            }
            else if (max < 23.6m)
            {
                return 0.08m;
            }
            else
            {
                return 0.12m;
            }
        }
    }
}
