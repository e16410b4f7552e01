/*
 * Keeps an INI-style document in memory as sections holding named entries, each entry holding an
 * ordered list of typed values (integer, decimal, boolean, string or compressed binary block), and
 * reads and writes it as text. Loading parses each line into sections and entries, and splits each
 * entry's comma-separated text into Value objects whose type is chosen from the token's shape.
 * Saving turns each Value back into a token that the same parser recognises. The typed Get and Set
 * methods reach one value by section, name and index through FindExisting and GetOrCreateNew,
 * which share the body dictionary with the load, save, enumerate, copy and merge methods. Setters
 * create missing sections and entries on demand, while getters return the caller's default when
 * the value is missing or of another type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

#pragma warning disable 1591           // Warning CS1591: Missing XML comment

namespace Utils
{
    // This class implements simple INI file access.
    //   Bool/Long/Ulong/Int/Uint (any numbers stored internally as long)
    //   Float (stored internally as decimal)
    //   String
    //   Binary Stream - Data encoded with Flate(Deflate Compression) then Base64
    //   Multiple-instance values with the same name

    public partial class IniFile
    {
        public IniFile()
        {
        }

        /// <summary>
        /// Used by both the StreamReader in LoadFromStream and the StreamWriter in SaveToStream, so
        /// a file must be read with the encoding it was written in; the default is UTF-16
        /// little-endian.
        /// </summary>
        public System.Text.Encoding Encoding { get; set; } = System.Text.Encoding.Unicode;

        // Escape characters for CR and LF in the literal string
        const Char esc_LF = '\xe00a';
        /// <summary>
        /// A string value is written between double quotes on one line, so Value.ToString replaces
        /// CR, LF and '"' inside it with these characters and GetToken turns them back; a quoted
        /// token on disk therefore holds no raw line break or inner quote.
        /// </summary>
        const Char esc_CR = '\xe00d';
        const Char esc_Quote = '\xe022'; // For internal use only

        /// <summary>
        /// Whether a null value is written (as an empty string) or left out.
        /// </summary>
        public enum NullInclusion
        {
            Include,
            Exclude,
        }

        /// <summary>
        /// The type decides both how Value.ToString writes a value and which getters accept it;
        /// Unknown marks a token FromString could not classify, and ValuesFromString drops such
        /// values.
        /// </summary>
        public enum Valuetype
        {
            String = 0, // String Type;
            Long = 1, // Decimal integer (Saved as 'Long')
            Float,
            Blob,      // BLOB(data block), Encoded in Base64+Deflate
            Boolean,
            Unknown = -1
        }

        /// <summary>
        /// One typed value of an entry. FromString and the typed setters store a long for Long, a
        /// decimal for Float, a bool for Boolean, a string for String and a byte[] for Blob;
        /// SetValue can also store other boxed numeric types under Long or Float.
        /// </summary>
        public class Value
        {
            public Valuetype type;    // Value type
            /// <summary>
            /// When non-empty, ToString writes a Long as "0x" followed by String.Format(format,
            /// value), e.g. format "{0:X8}" with 255 gives "0x000000FF"; FromString sets it only
            /// for 0x-prefixed input.
            /// </summary>
            public string format; // Format for long
            public object value;

            public Value(string from)
            {
                FromString(from);
            }

            /// <summary>
            /// Deep copy used by Entry.Assign: a Blob's byte array is cloned so the copy and the
            /// source never share the buffer, while strings and boxed numbers are shared as they
            /// are.
            /// </summary>
            public Value(Value rhs)
            {
                type = rhs.type;
                format = rhs.format;
                value = (rhs.value is byte[] b) ? b.Clone() : rhs.value;
            }

            /// <summary>
            /// The order of checks matters. "false" has to be tested before the 'f' float prefix,
            /// and "0x" before plain digits. An empty string, which GetToken yields for an empty
            /// unquoted field, falls through to Unknown.
            /// </summary>
            public void FromString(string from)
            {
                // Reading the first character once, with '\0' for an empty token, lets every later
                // test run without a length check.
                Char c0 = from.Length > 0 ? from[0] : '\0';
                // A token quoted at both ends is a String; GetToken has already turned the escape
                // characters back into CR, LF and '"', so only the outer quotes are cut here.
                if (from.StartsWith("\"") && from.EndsWith("\""))
                {
                    type = Valuetype.String;
                    value = (String)from.Substring(1, (int)from.Length - 2);
                    return;
                }
                else if (from.Length > 2 && c0 == '0')
                {
                    // "0x1F" parses as hex to 31 and gets format "{0:X8}" because it fits in 32
                    // bits, so it is saved back as "0x0000001F"; a value above 0xffffffff gets
                    // "{0:X16}". Unparsable hex becomes 0 but keeps the Long type, and the length
                    // check sends "0x" alone to the decimal branch below, where it also becomes 0.
                    if (from[1] == 'x' || from[1] == 'X')
                    {
                        type = Valuetype.Long;
                        long v = 0;
                        if (Int64.TryParse((from).Remove(0, 2), System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture, out v))
                            value = v;
                        else
                            value = 0L;
                        format = ((ulong)System.Convert.ToInt64(value) <= (ulong)0xffffffff) ? "{0:X8}" : "{0:X16}";
                        return;
                    }
                }
                // A leading digit or minus means a plain number: a '.' anywhere makes it a Float
                // parsed with the invariant culture ("-2.5" gives -2.5m), otherwise a decimal Long
                // ("42" gives 42). A failed parse stores 0 of the chosen type rather than Unknown.
                if (c0 == '-' || Char.IsDigit(c0))
                {
                    if (from.Contains("."))
                    {
                        type = Valuetype.Float;
                        decimal v2 = 0;
                        if (Decimal.TryParse(from, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out v2))
                            value = v2;
                        else
                            value = 0.0m;
                        return;
                    }
                    type = Valuetype.Long;
                    long v1 = 0;
                    if (Int64.TryParse(from, out v1))
                        value = v1;
                    else
                        value = 0L;
                    return;
                }
                else if (from.Equals("true", StringComparison.InvariantCultureIgnoreCase))
                {
                    type = Valuetype.Boolean;
                    value = true;
                    return;
                }
                else if (from.Equals("false", StringComparison.InvariantCultureIgnoreCase))
                {
                    type = Valuetype.Boolean;
                    value = false;
                    return;
                }
                else if (c0 == '#')
                {
                    type = Valuetype.Long;
                    long v = 0;
                    if (Int64.TryParse((from).Remove(0, 1), System.Globalization.NumberStyles.HexNumber, System.Globalization.CultureInfo.InvariantCulture, out v))
                        value = v;
                    else
                        value = 0L;
                    return;
                }
                else if (c0 == 'f')
                {
                    type = Valuetype.Float;
                    decimal v = 0.0m;
                    if (Decimal.TryParse((from).Remove(0, 1), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out v))
                        value = v;
                    else
                        value = 0.0m;
                    return;
                }
                else if (from == "<>")
                {
                    type = Valuetype.Blob;
                    // caller fetches following lines up to "<eos>"
                    return;
                }
                // Unquoted words other than true and false, such as abc, end here and are
                // discarded by ValuesFromString.
                type = Valuetype.Unknown;
            }

            /// <summary>
            /// Produces the token text that FromString parses back; each case mirrors one branch
            /// there.
            /// </summary>
            public override string ToString()
            {
                switch (type)
                {
                    case Valuetype.Long:
                        if (!format.IsNullOrEmpty())
                        {
                            // SetValue can store a boxed int rather than a long, so the type code
                            // picks the unboxing cast that matches before formatting.
                            return ("0x" + String.Format(format, (System.Type.GetTypeCode(value.GetType()) == System.TypeCode.Int32) ? (int)value : (long)value));
                        }
                        break;
                    case Valuetype.Float:
                        // decimal.ToString follows the current culture, so a decimal comma is
                        // replaced to give the invariant form FromString parses, e.g. 1,5 is
                        // written as "f1.5".
                        return ('f' + value.ToString().Replace(',', '.'));
                    case Valuetype.String:
                        return ('"' + ((string)value).Replace('"', esc_Quote).Replace('\r', esc_CR).Replace('\n', esc_LF) + '"');
                    case Valuetype.Blob:
                        {
                            string sblock;
                            // A Blob is written as "<>", then the encoded text, then a line
                            // reading <eos>, the layout LoadFromStream reads back; if encoding
                            // fails the case falls through to value.ToString().
                            if (FlatedBase64.Encode(value as byte[], out sblock))
                                return ("<>" + "\r\n" + sblock + "\r\n" + '<' + "eos" + '>');
                        }
                        break;
                }
                // Long without format and Boolean end here: a Long prints in decimal and a bool as
                // "True" or "False", which FromString matches case-insensitively.
                return (value.ToString());
            }
        }

        /// <summary>
        /// A named entry and its ordered values; every index argument in IniFile is a position in
        /// values.
        /// </summary>
        public class Entry
        {
            public string name;    // Entry name;
            public List<Value> values = new List<Value>();  // Values
            public bool IsEmpty() { return ((values.Count == 0)); }
            /// <summary>
            /// Copies rhs's name and replaces the values with copies made by the Value copy
            /// constructor, so both entries can change independently afterwards; the Entry object
            /// itself stays the same, so any dictionary slot holding it stays valid.
            /// </summary>
            public void Assign(Entry rhs)
            {
                name = rhs.name;
                values.Clear();
                foreach (Value v in rhs.values)
                    values.Add(new Value(v));
            }

            /// <summary>
            /// Cuts the first token off from and returns it, leaving from at the next token, or
            /// returns null once from is empty. A quoted token runs to the next '"', keeps commas
            /// inside it and comes back with its quotes and decoded escapes; a missing closing
            /// quote is added. An unquoted token runs to the next comma. For the text "a,b", 5 the
            /// first call returns "a,b" with its quotes and leaves 5; the next returns 5 and leaves
            /// an empty string.
            /// </summary>
            string GetToken(ref string from)
            {
                if (from == "")
                    return null;

                string tok = "";
                int pos = 0;
                if (from.Length > 0 && from[0] == '"')
                {
                    tok = "\"";
                    pos++;
                    while (pos < from.Length)
                    {
                        if (from[pos] == '"')
                        {
                            tok += '"';
                            pos++;
                            break;
                        }
                        switch (from[pos])
                        {
                            case esc_LF:
                                tok += '\n';
                                break;
                            case esc_CR:
                                tok += '\r';
                                break;
                            case esc_Quote:
                                tok += '"';
                                break;
                            default:
                                tok += from[pos];
                                break;
                        }
                        pos++;
                    }
                    if (!tok.EndsWith("\""))
                        tok += '"';
                }
                else
                {
                    while (pos < from.Length)
                    {
                        if (from[pos] == ',')
                        {
                            pos++;
                            break;
                        }
                        tok += from[pos];
                        pos++;
                    }
                }
                // Whitespace and commas after the token are all skipped below, so "1,,2" yields
                // only 1 and 2; only a comma at the very start yields an empty token, which
                // FromString turns into Unknown.
                tok = tok.Trim();

                // fetch next literal
                while (pos < from.Length && (from[pos] <= ' ' || (from[pos] == ',')))
                    pos++;
                if (pos < from.Length)
                    from = from.Substring(pos);
                else
                    from = "";
                return (tok);
            }

            /// <summary>
            /// Collects tokens until GetToken returns null, which happens once the remaining text
            /// is empty.
            /// </summary>
            string[] SplitToStrings(string from)
            {
                List<string> slist = new List<string>();
                string tok = null;
                while ((tok = GetToken(ref from)) != null)
                    slist.Add(tok);
                return slist.ToArray();
            }

            // caller have to check IsEmpty() to tell its failure
            // ',' is the delimiter.
            // Exception: quoted string will not be ended with ','
            // Stream data should be eos-terminated
            public void ValuesFromString(string from)
            {
                // Appends to values rather than replacing them and silently drops Unknown tokens,
                // so "1, abc, 2" gives two Long values.
                foreach (var each in SplitToStrings(from))
                {
                    Value v = new Value(each);
                    if (v.type != Valuetype.Unknown)
                        values.Add(v);
                }
                return;
            }

            /// <summary>
            /// A Blob takes the whole line, so only values[0] is written for it; other entries join
            /// their tokens with commas, e.g. 1, true and "x" become 1,True,"x".
            /// </summary>
            public override string ToString()
            {
                if (values[0].type == Valuetype.Blob)
                    // stream should be standalone
                    return values[0].ToString();
                string str = "";
                foreach (Value each in values)
                {
                    if (str != "")
                        str += ",";
                    str += each.ToString();
                }
                return (str);
            }
        }

        /// <summary>
        /// A section name and its entries keyed by entry name; the dictionary holds one entry per
        /// name, so a name repeated within a section in a file keeps only its last line.
        /// </summary>
        class Section
        {
            public string name;
            public Dictionary<string, Entry> entries = new Dictionary<string, Entry>();
            /// <summary>
            /// Returns a sorted copy for output, ordered by string.CompareTo on the names, so saved
            /// text lists entries alphabetically whatever order they were set in; the dictionary is
            /// left unchanged.
            /// </summary>
            public List<Entry> SortedEntries() {
                List<Entry> list = entries.Values.ToList();
                list.Sort((x, y) => x.name.CompareTo(y.name));
                return list;
            }
        }

        /// <summary>
        /// Sections keyed by name with the default ordinal, case-sensitive string comparer, so
        /// "Main" and "main" are different sections.
        /// </summary>
        Dictionary<string, Section> body = new Dictionary<string, Section>();

        public bool IsEmpty()
        {
            return (body.Count == 0);
        }

        public int GetSectionCount()
        {
            return (body.Count);
        }

        public void Clear()
        {
            body.Clear();
        }

        /// <summary>
        /// Opens the file read-only and parses it through LoadFromStream; any exception, such as a
        /// missing file, is caught and reported as false.
        /// </summary>
        public bool LoadFromFile(string filepath)
        {
            try
            {
                System.IO.FileStream ins = new System.IO.FileStream(filepath, System.IO.FileMode.Open, System.IO.FileAccess.Read);
                return LoadFromStream(ins);
            }
            catch { }
            return (false);
        }

        /// <summary>
        /// Parses the text through the same stream path as a file; the stream is disposed when
        /// parsing ends.
        /// </summary>
        public bool LoadFromString(string str)
        {
            using (System.IO.Stream ins = Func.StreamFromString(str))
            {
                return LoadFromStream(ins);
            }
        }

        /// <summary>
        /// Disposing the StreamReader also closes ins, so the stream cannot be used again after
        /// loading.
        /// </summary>
        public bool LoadFromStream(System.IO.Stream ins)
        {
            try
            {
                // Open configuration file
                using (System.IO.TextReader txtRd = new System.IO.StreamReader(ins, Encoding))
                {
                    return LoadFromStream(txtRd);
                }
            }
            catch { }
            return (false);
        }

        /// <summary>
        /// Parses line by line into whatever sections body already holds, since nothing is cleared
        /// first: a repeated [Section] reopens that section and a repeated entry name replaces the
        /// earlier entry. Lines before the first header, lines not starting with a letter or digit,
        /// lines without '=' and entries with no usable value are skipped. Returns true if at least
        /// one section exists afterwards; an exception gives false and keeps what was read so far.
        /// </summary>
        public bool LoadFromStream(System.IO.TextReader txtRd)
        {
            try
            {
                // Drops a leading U+FEFF if the reader still yields one, such as the one
                // ToString() puts in front of its text, so it does not become part of the first
                // line.
                if (txtRd.Peek() == '\xfeff')   // Skip Unicode BOM
                    txtRd.Read();
                Section csect = null;
                for (; ; )
                {
                    // Read a text
                    String line = txtRd.ReadLine();
                    if (line == null)
                        break;
                    line = line.Trim();
                    // Skip blank and comment lines
                    if (line == "" || line[0] == ';')
                        continue;

                    // The brackets are cut without trimming the inner text, so "[ Main ]" names
                    // the section " Main ".
                    if (line.StartsWith("[") && line.EndsWith("]"))
                    {
                        // Section
                        line = line.Substring(1, (line.Length - 2));
                        if (!body.TryGetValue(line, out csect))
                        {
                            csect = new Section();
                            csect.name = line;
                            body[line] = csect;
                        }
                    }
                    else if (csect != null && Char.IsLetterOrDigit(line[0]))
                    {
                        // Entry + Value
                        string[] val = line.Split(new char[] { '=' }, 2);
                        // Split at the first '=' only, so in Path="a=b" the name is Path and the
                        // value text is "a=b" with its quotes.
                        if (val.Length == 2)
                        {
                            // Entry ([Section]Name,Value-array)
                            Entry cent = new Entry();
                            cent.name = val[0].Trim();
                            cent.ValuesFromString(val[1]);
                            if (!cent.IsEmpty())
                            {
                                //   Stream data
                                if (cent.values[0].type == IniFile.Valuetype.Blob)
                                {
                                    // base64 String
                                    string b64 = "";
                                    // The Blob text follows on its own lines; they are trimmed and
                                    // joined until a line reading exactly <eos> or the end of
                                    // input.
                                    while ((line = txtRd.ReadLine()) != null)
                                    {
                                        line = line.Trim();
                                        if (line == "<eos>")
                                            break;
                                        b64 += line;
                                    }

                                    // Binary data
                                    System.IO.MemoryStream bis = new System.IO.MemoryStream();
                                    // When decoding fails the entry is dropped and parsing resumes
                                    // after the Blob lines already consumed.
                                    if (!FlatedBase64.Decode(b64, bis))
                                        continue;
                                    cent.values[0].value = bis.ToArray();
                                }
                                csect.entries[cent.name] = cent;
                            }
                        }
                    }
                }
                return (!IsEmpty());
            }
            catch
            {
            }
            return (false);
        }

        /// <summary>
        /// OpenOrCreate followed by SetLength(0) empties an existing file, so shorter output leaves
        /// no old bytes behind; exceptions from opening or writing yield false.
        /// </summary>
        public bool SaveToFile(string filepath)
        {
            try
            {
                System.IO.FileStream outs = new System.IO.FileStream(filepath, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write);
                outs.SetLength(0);
                return SaveToStream(outs);
            }
            catch { }
            return (false);
        }

        /// <summary>
        /// Writes sections in the dictionary's enumeration order with a blank line between them,
        /// and each section's entries sorted by name as name=tokens. Disposing the StreamWriter
        /// flushes it and closes outs.
        /// </summary>
        public bool SaveToStream(System.IO.Stream outs)
        {
            try
            {
                using (System.IO.TextWriter txtWr = new System.IO.StreamWriter(outs, Encoding))
                {
                    foreach (Section sect in body.Values)
                    {
                        if (sect != body.Values.First())
                        {
                            txtWr.WriteLine("");    // insert blank line
                        }
                        txtWr.WriteLine('[' + sect.name + ']');
                        foreach (Entry ent in sect.SortedEntries())
                        {
                            // Write "Name=Value,Value,Value..."
                            txtWr.WriteLine(ent.name + "=" + ent.ToString());
                        }
                    }
                }
            }
            catch
            {
                return (false);
            }
            return (true);
        }

        /// <summary>
        /// Builds the same text SaveToStream writes, with CRLF line ends and an optional leading
        /// U+FEFF; on an exception it returns object.ToString(), the type name, instead of
        /// throwing.
        /// </summary>
        public string ToString(bool writeBOM)
        {
            try
            {
                StringBuilder sb = writeBOM ? new StringBuilder("\xfeff") : new StringBuilder("");

                foreach (Section sect in body.Values)
                {
                    if (sect != body.Values.First())
                    {
                        sb.Append("\r\n");    // insert blank line
                    }
                    sb.Append('[' + sect.name + ']' + "\r\n");
                    foreach (Entry ent in sect.SortedEntries())
                    {
                        // Write "Name=Value,Value,Value..."
                        sb.Append(ent.name + "=" + ent.ToString() + "\r\n");
                    }
                }
                return sb.ToString();
            }
            catch { }
            return base.ToString();
        }

        /// <summary>
        /// Same text as ToString(true): it always starts with U+FEFF, which LoadFromStream skips,
        /// so Clone can round-trip through it.
        /// </summary>
        public override string ToString()
        {
            try
            {
                StringBuilder sb = new StringBuilder("\xfeff");

                foreach (Section sect in body.Values)
                {
                    if (sect != body.Values.First())
                    {
                        sb.Append("\r\n");    // insert blank line
                    }
                    sb.Append('[' + sect.name + ']' + "\r\n");
                    foreach (Entry ent in sect.SortedEntries())
                    {
                        // Write "Name=Value,Value,Value..."
                        sb.Append(ent.name + "=" + ent.ToString() + "\r\n");
                    }
                }
                return sb.ToString();
            }
            catch { }
            return base.ToString();
        }

        //
        // "index": position of the value within the entry
        // Read: [0..n], -1 for the last value
        // Write: [0..n], negative to append a new value
        //

        public long GetLong(string section, string name, long defValue, int index = 0)
        {
            // Only a Long counts; a String, Float or Boolean at that place gives defValue just as
            // a missing value does, and index -1 reads the last value.
            Value sv = FindExisting(section, name, index);
            if (sv != null && sv.type == Valuetype.Long)
            {
                return System.Convert.ToInt64(sv.value);
            }
            return defValue;
        }

        /// <summary>
        /// GetULong, GetInt and GetUInt all read through GetLong and cast its result, so they
        /// accept the same values and defaults.
        /// </summary>
        public ulong GetULong(string section, string name, ulong defValue, int index = 0)
        {
            return (ulong)GetLong(section, name, (long)defValue, index);
        }

        public int GetInt(string section, string name, int defValue, int index = 0)
        {
            return (int)GetLong(section, name, defValue, index);
        }


        public uint GetUInt(string section, string name, uint defValue, int index = 0)
        {
            return (uint)GetLong(section, name, defValue, index);
        }

        /// <summary>
        /// Reads positions 0, 1, ... while EntryExists reports the position, so the list has one
        /// item per stored value; a value that is not a Long appears as -1. Returns null, not an
        /// empty list, when the entry is missing.
        /// </summary>
        public List<int> GetIntList(string section, string name)
        {
            List<int> list = null;
            for (int i = 0; EntryExists(section, name, i); i++)
            {
                if (list == null)
                    list = new List<int>();
                list.Add(GetInt(section, name, -1, i));
            }
            return list;
        }

        /// <summary>
        /// Accepts either an enum name stored as a String, matched case-insensitively as SetEnum
        /// writes it, or a number stored as a Long; the (int)(object) conversions require T's
        /// underlying type to be int.
        /// </summary>
        public T GetEnum<T>(string section, string name, T defValue, int index = 0) where T : struct, Enum
        {
            string str = GetString(section, name, null, index);
            if (!str.IsNullOrEmpty() && Enum.TryParse(str, true, out T r))
                return r;
            return (T)(object)GetInt(section, name, (int)(object)defValue, index);
        }

        /// <summary>
        /// Stops at the first value that is not a String; strings Enum.TryParse rejects are
        /// skipped, so the result can be shorter than the entry, and it is null when nothing
        /// parsed.
        /// </summary>
        public List<T> GetEnumList<T>(string section, string name) where T : struct, Enum
        {
            List<T> list = null;
            for (int i = 0; EntryExists(section, name, i); i++)
            {
                var t = GetString(section, name, null, i);
                if (t == null)
                    break;
                if (Enum.TryParse(t, true, out T r))
                {
                    if (list == null)
                        list = new List<T>();
                    list.Add(r);
                }
            }
            return list;
        }

        /// <summary>
        /// Besides true and false, a Long counts as a boolean with nonzero meaning true, which is
        /// also how SetValue stores a bool (1 or 0).
        /// </summary>
        public bool GetBool(string section, string name, bool defValue, int index = 0)
        {
            Value sv = FindExisting(section, name, index);
            if (sv != null)
            {
                if (sv.type == Valuetype.Boolean)
                    return (bool)sv.value;
                if (sv.type == Valuetype.Long)
                    return System.Convert.ToInt64(sv.value) != 0;
            }
            return defValue;
        }

        /// <summary>
        /// A Long is accepted and widened, e.g. 3 gives 3m; Boolean and String values give
        /// defValue.
        /// </summary>
        public decimal GetFloat(string section, string name, decimal defValue, int index = 0)
        {
            Value sv = FindExisting(section, name, index);
            if (sv != null)
            {
                if (sv.type == Valuetype.Float)
                    return System.Convert.ToDecimal(sv.value);
                if (sv.type == Valuetype.Long)
                    return (decimal)System.Convert.ToInt64(sv.value);
            }
            return defValue;
        }

        /// <summary>
        /// Only String values count; a number at that place gives defValue rather than its text,
        /// e.g. a stored 5 with defValue "" returns "".
        /// </summary>
        public string GetString(string section, string name, string defValue = "", int index = 0)
        {
            Value sv = FindExisting(section, name, index);
            if (sv != null && sv.type == Valuetype.String)
            {
                return (sv.value.ToString());
            }
            return (defValue);
        }

        /// <summary>
        /// Collects String values from index 0 until the first position that is missing or not a
        /// String; returns defValue when not even index 0 is a String.
        /// </summary>
        public List<string> GetStringList(string section, string name, List<string> defValue = null)
        {
            List<string> list = null;
            int i = 0;
            for (; ; )
            {
                var v = GetString(section, name, null, i++);
                if (v == null)
                    break;
                if (list == null)
                    list = new List<string>();
                list.Add(v);
            }
            return list.IsNullOrEmpty() ? defValue : list;
        }

        /// <summary>
        /// Only position 0 is checked because a Blob is saved as a standalone entry.
        /// </summary>
        public byte[] GetBlob(string section, string name)
        {
            Value sv = FindExisting(section, name, 0);
            if (sv != null && sv.type == Valuetype.Blob)
            {
                return sv.value as byte[];
            }
            return null;
        }

        /// <summary>
        /// Returns the raw boxed value whatever its type, or null when nothing is at that place.
        /// </summary>
        public object GetValue(string section, string name, int index = 0)
        {
            return FindExisting(section, name, index)?.value;
        }

        /// <summary>
        /// GetOrCreateNew returns null for an index more than one past the last value, and then
        /// nothing is written. A format makes the value save as 0x-prefixed hex; a null format
        /// saves it in decimal.
        /// </summary>
        public void SetLong(string section, string name, long value, int index = 0, string format = null)
        {
            Value sv = GetOrCreateNew(section, name, index);
            if (sv != null)
            {
                sv.type = Valuetype.Long;
                sv.format = format;
                sv.value = value;
            }
        }

        public void SetULong(string section, string name, ulong value, int index = 0, string format = null)
        {
            SetLong(section, name, (long)value, index, format);
        }

        public void SetInt(string section, string name, int value, int index = 0, string format = null)
        {
            SetLong(section, name, (long)value, index, format);
        }

        public void SetUInt(string section, string name, uint value, int index = 0, string format = null)
        {
            SetLong(section, name, (long)value, index, format);
        }

        /// <summary>
        /// Writes positions 0 to Count-1, overwriting or appending; values from an earlier, longer
        /// list beyond Count stay in place. A null or empty list changes nothing.
        /// </summary>
        public void SetIntList(string section, string name, List<int> list)
        {
            if (!list.IsNullOrEmpty())
            {
                int i = 0;
                foreach (var v in list)
                    SetInt(section, name, v, i++);
            }
        }

        /// <summary>
        /// Stores the name so GetEnum can read it back by name; Enum.GetName returns null for a
        /// value with no defined name, and SetString then stores an empty string.
        /// </summary>
        public void SetEnum<T>(string section, string name, T value, int index = 0) where T : Enum
        {
            SetString(section, name, Enum.GetName(typeof(T), value), index);
        }

        public void SetEnumList<T>(string section, string name, List<T> list) where T : Enum
        {
            if (!list.IsNullOrEmpty())
            {
                int i = 0;
                // Unlike SetEnum, a value with no defined name is written as its number text,
                // which Enum.TryParse in GetEnumList also accepts.
                foreach (var v in list)
                    SetString(section, name, v.ToString(), i++);
            }
        }

        public void SetBool(string section, string name, bool value, int index = 0)
        {
            Value sv = GetOrCreateNew(section, name, index);
            if (sv != null)
            {
                sv.type = Valuetype.Boolean;
                sv.value = value;
            }
        }

        public void SetFloat(string section, string name, decimal value, int index = 0)
        {
            Value sv = GetOrCreateNew(section, name, index);
            if (sv != null)
            {
                sv.type = Valuetype.Float;
                sv.value = value;
            }
        }

        public void SetString(string section, string name, string value, int index = 0)
        {
            Value sv = GetOrCreateNew(section, name, index);
            if (sv != null)
            {
                sv.type = Valuetype.String;
                // A null string is stored as "", so it reads back as an empty string rather than
                // as GetString's defValue.
                sv.value = value ?? "";
            }
        }

        // Forms that take the null handling before the position. A value type is never null, so
        // for them it changes nothing; with Exclude a null string is not written.
        public void SetString(string section, string name, string value, NullInclusion nullDefault, int index = 0)
        {
            if (value == null && nullDefault == NullInclusion.Exclude)
                return;
            SetString(section, name, value, index);
        }

        public void SetInt(string section, string name, int value, NullInclusion nullDefault, int index = 0)
        {
            SetInt(section, name, value, index);
        }

        public void SetLong(string section, string name, long value, NullInclusion nullDefault, int index = 0)
        {
            SetLong(section, name, value, index);
        }

        public void SetBool(string section, string name, bool value, NullInclusion nullDefault, int index = 0)
        {
            SetBool(section, name, value, index);
        }

        public int GetInt(string section, string name, int defValue, NullInclusion nullDefault, int index = 0)
        {
            return GetInt(section, name, defValue, index);
        }

        public string GetString(string section, string name, string defValue, NullInclusion nullDefault, int index = 0)
        {
            return GetString(section, name, defValue, index);
        }

        public void SetStringList(string section, string name, List<string> list)
        {
            if (!list.IsNullOrEmpty())
            {
                int i = 0;
                foreach (var v in list)
                    SetString(section, name, v, i++);
            }
        }

        /// <summary>
        /// Appends after the existing values, starting at values.Count, so an entry holding a and b
        /// plus the list [c] ends as a, b, c; without an entry yet it behaves like SetStringList.
        /// </summary>
        public void AddStringList(string section, string name, List<string> list)
        {
            if (!list.IsNullOrEmpty())
            {
                var entry = GetEntry(section, name);
                if (entry == null)
                {
                    SetStringList(section, name, list);
                    return;
                }
                var index = entry.values.Count;
                foreach (var v in list)
                    SetString(section, name, v, index++);
            }
        }


        /// <summary>
        /// Always writes position 0, replacing whatever value is there; other values of the entry
        /// stay in memory but are not saved, since Entry.ToString writes only the Blob.
        /// </summary>
        public void SetBlob(string section, string name, byte[] value)
        {
            Value sv = GetOrCreateNew(section, name, 0);
            if (sv != null)
            {
                sv.type = Valuetype.Blob;
                sv.value = value;
            }
        }

        /// <summary>
        /// Picks the Value type from the runtime type name, so one setter serves any boxed
        /// primitive; a null value returns before any section or entry is created.
        /// </summary>
        public void SetValue(string section, string name, object value, int index = 0)
        {
            if (value == null)
                // removing entry is not supported
                return;

            Value sv = GetOrCreateNew(section, name, index);
            if (sv != null)
            {
                string typeName = value.GetType().Name;
                switch (typeName.ToLowerInvariant())
                {
                    case "string":
                        sv.type = Valuetype.String;
                        sv.value = value;
                        return;
                    case "boolean":
                        // A bool becomes Long 1 or 0, stored as a boxed int, which GetBool reads
                        // back as true or false.
                        sv.type = Valuetype.Long;
                        sv.value = (bool)value == true ? 1 : 0;
                        return;
                    case "char":
                    case "int16":
                    case "uint16":
                    case "int32":
                    case "uint32":
                    case "int64":
                    case "uint64":
                        // Stored as passed, without conversion; GetLong reads these through
                        // Convert.ToInt64.
                        sv.type = Valuetype.Long;
                        sv.value = value;
                        return;
                    case "decimal":
                    case "single":
                    case "double":
                        sv.type = Valuetype.Float;
                        sv.value = value;
                        return;
                }
                // Any other type keeps Unknown: it is saved as its ToString() text and only
                // GetValue returns it, since the typed getters check the type.
                sv.type = Valuetype.Unknown;
                sv.value = value;
            }
        }

        /// <summary>
        /// Read-side lookup that never creates anything: returns the value at index 0 to Count-1,
        /// the last value for -1, and null for a missing section or name or any other index.
        /// </summary>
        Value FindExisting(string section, string name, int index)
        {
            if (body.TryGetValue(section, out Section sect))
            {
                if (sect.entries.ContainsKey(name))
                {
                    Entry ent = sect.entries[name];
                    if (index >= 0 && index < ent.values.Count)
                    {
                        return (ent.values[index]);
                    }
                    else if (index == -1)
                    {
                        // Get Last Value
                        return (ent.values.Last());
                    }
                }
            }
            return (null);
        }

        /// <summary>
        /// Write-side lookup: creates the section and entry if needed and returns the Value to
        /// overwrite. A negative index or one equal to the count appends, and a larger index
        /// returns null so the caller writes nothing. With values [1, 2], index 1 returns the
        /// second, index 2 or -1 adds a third, and index 5 gives null.
        /// </summary>
        Value GetOrCreateNew(string section, string name, int index)
        {
            if (!body.TryGetValue(section, out Section sect))
            {
                // New section
                sect = new Section();
                sect.name = section;
                body[section] = sect;
            }
            Entry ent;
            if (sect.entries.ContainsKey(name))
            {
                ent = sect.entries[name];
            }
            else
            {
                // New entry
                ent = new Entry();
                ent.name = name;
                // A new entry starts with one placeholder, Long -1, so it is never empty; a
                // negative index is turned into 0 so the first write replaces this placeholder
                // instead of appending after it.
                ent.ValuesFromString("-1");
                sect.entries[name] = ent;
                if (index < 0)
                    index = 0;
            }
            // Update or Append value
            if (index < 0) // allow new appending
                index = ent.values.Count; // force appending
            if (index < ent.values.Count)
            {
                return (ent.values[index]);
            }
            else if (index == ent.values.Count)
            {
                // append new one
                Value sv = new Value("-1");
                ent.values.Add(sv);
                return (sv);
            }
            return (null);
        }

        /// <summary>
        /// With a prefix, only the first min(prefix length, name length) characters are compared,
        /// case-insensitively, so "Net" matches "Network" and also a section named "N". Returns
        /// null rather than an empty list when nothing matches.
        /// </summary>
        public List<string> EnumSections(string section = null)
        {
            List<string> names = new List<string>();
            foreach (Section sect in body.Values)
            {
                if (!section.IsNullOrEmpty())
                {
                    int len = System.Math.Min(section.Length, sect.name.Length);
                    if (String.Compare(section, 0, sect.name, 0, len, StringComparison.InvariantCultureIgnoreCase) == 0)
                    {
                        names.Add(sect.name);
                    }
                }
                else
                {
                    names.Add(sect.name);
                }
            }
            return (names.Count == 0) ? null : names;
        }

        /// <summary>
        /// Same prefix rule as EnumSections applied to one section's entry names, in dictionary
        /// order; null for a missing or empty section or when nothing matches.
        /// </summary>
        public List<string> EnumNames(string section, string name = null)
        {
            if (!body.TryGetValue(section, out Section sect) || sect.entries.Count == 0)
                return null;
            List<string> names = new List<string>();
            foreach (Entry each in sect.entries.Values)
            {
                if (!name.IsNullOrEmpty())
                {
                    int len = System.Math.Min(name.Length, each.name.Length);
                    if (String.Compare(name, 0, each.name, 0, len, StringComparison.InvariantCultureIgnoreCase) == 0)
                    {
                        names.Add(each.name);
                    }
                }
                else
                {
                    names.Add(each.name);
                }
            }
            return (names.Count == 0) ? null : names;
        }

        public bool SectionExists(string section)
        {
            return (body.ContainsKey(section));
        }

        /// <summary>
        /// With the default pos -1 only the name is checked; a pos of 0 or more also requires more
        /// than pos values, which the list readers use as their loop test.
        /// </summary>
        public bool EntryExists(string section, string name, int pos = -1)
        {
            if (!body.TryGetValue(section, out Section sect))
            {
                return (false);
            }
            return (sect.entries.ContainsKey(name) && (pos < 0 || pos < sect.entries[name].values.Count));
        }

        /// <summary>
        /// Returns the live Entry, so changes made to it show in this file without another Set
        /// call.
        /// </summary>
        public Entry GetEntry(string section, string name)
        {
            if (!body.TryGetValue(section, out Section sect))
            {
                return null;
            }

            if (!sect.entries.ContainsKey(name))
            {
                return null;
            }

            return sect.entries[name];
        }

        /// <summary>
        /// Does nothing if the section is missing; otherwise stores the given object itself under
        /// entry.name, replacing any entry with that name.
        /// </summary>
        public void SetEntry(string section, Entry entry)
        {
            if (body.TryGetValue(section, out Section sect))
            {
                sect.entries[entry.name] = entry;
            }
        }

        // Removing Operations

        public bool RemoveSection(string section)
        {
            if (body.ContainsKey(section))
            {
                body.Remove(section);
                return true;
            }
            return (false);
        }

        /// <summary>
        /// If newSectionName is already in use, that section is replaced by the renamed one; the
        /// entries move with the Section object unchanged.
        /// </summary>
        public bool RenameSection(string sectionName, string newSectionName)
        {
            if (!body.TryGetValue(sectionName, out Section sect))
                return false;
            body.Remove(sectionName);
            sect.name = newSectionName;
            body[sect.name] = sect;
            return true;
        }

        public bool RemoveEntry(string section, string name)
        {
            if (body.TryGetValue(section, out Section sect))
            {
                if (sect.entries.ContainsKey(name))
                {
                    sect.entries.Remove(name);
                    return true;
                }
            }
            return (false);
        }

        //
        // Copying Operations
        //
        // Copy an entry from rhs to this section (overwritten)
        // Values are copied (not shared with rhs)
        public bool CopyEntryFrom(IniFile rhs, string section, string name)
        {
            var rent = rhs.GetEntry(section, name);
            if (rent == null)
                return (false);

            // Called only to make sure the section and entry exist; Assign then replaces the
            // placeholder value with copies of rhs's values.
            GetOrCreateNew(section, name, 0);
            var lent = GetEntry(section, name);
            if (lent == null)
                return (false);

            lent.Assign(rent);
            return true;
        }

        /// <summary>
        /// Copies from rhs_section in rhs into section here, keeping the entry name.
        /// </summary>
        public bool CopyEntryFrom(IniFile rhs, string rhs_section, string section, string name)
        {
            var rent = rhs.GetEntry(rhs_section, name);
            if (rent == null)
                return (false);

            GetOrCreateNew(section, name, 0);
            var lent = GetEntry(section, name);
            if (lent == null)
                return (false);

            lent.Assign(rent);
            return true;
        }

        // Clone Operation
        // Please use [CopyEntryFrom] to partial copy
        public IniFile Clone(string section = null)
        {
            IniFile lhs = new IniFile();
            // The copy is made by writing this file to text and parsing it back, so no Section,
            // Entry or Value is shared with the source, but only what the text form keeps
            // survives; for example an int stored by SetValue comes back as a long.
            lhs.LoadFromString(ToString());
            if (!section.IsNullOrEmpty())
            {
                var names = lhs.EnumSections(null);
                if (names != null)
                {
                    foreach (var each in names)
                    {
                        // Sections not sharing the prefix, by the same min-length rule as
                        // EnumSections, are removed from the copy.
                        int len = System.Math.Min(section.Length, each.Length);
                        if (string.Compare(section, 0, each, 0, len, StringComparison.InvariantCultureIgnoreCase) != 0)
                        {
                            lhs.RemoveSection(each);
                        }
                    }
                }
            }
            return lhs;
        }

        // Merger Operation
        public void Add(IniFile rhs, bool overwriteExistingEntries = true)
        {
            // Merges by reference: sections and entries taken from rhs are the same objects
            // afterwards, so later changes through either file show in both. For a section in both
            // files entries are merged per name, with overwriteExistingEntries deciding whether
            // rhs replaces an existing entry; a section only in rhs is added whole.
            foreach (Section rsect in rhs.body.Values)
            {
                if (body.ContainsKey(rsect.name))
                {
                    Section lsect = body[rsect.name];
                    foreach (Entry rent in rsect.entries.Values)
                    {
                        if (lsect.entries.ContainsKey(rent.name))
                        {
                            if (overwriteExistingEntries)
                                lsect.entries[rent.name] = rent;
                        }
                        else
                            lsect.entries[rent.name] = rent;
                    }
                }
                else
                    body[rsect.name] = rsect;
            }
        }

        /// <summary>
        /// Stores each item as its own entry named prefix plus position, e.g. prefix "File" gives
        /// File0, File1, ..., each holding the string at value position index; entries left from an
        /// earlier, longer list are not removed.
        /// </summary>
        public void SetStringEntriesList(List<string> list, string section, string prefix, int index = 0)
        {
            for (int i = 0; i < list.Count; i++)
            {
                SetString(section, $"{prefix}{i}", list[i], index);
            }
        }

        public List<string> GetStringEntriesList(string section, string prefix, int index = 0)
        {
            List<string> list = null;
            int i = 0;
            for (; ; )
            {
                var s = GetString(section, $"{prefix}{i}", null, index);
                // Stops at the first missing or empty string, so an empty item written by
                // SetStringEntriesList ends the list there and later items are not read.
                if (s.IsNullOrEmpty())
                    break;
                if (list == null)
                    list = new List<string>();
                list.Add(s);
                i++;
            }
            return list;
        }

        public void SetIntEntriesList(List<int> list, string section, string prefix, int index = 0)
        {
            for (int i = 0; i < list.Count; i++)
            {
                SetInt(section, $"{prefix}{i}", list[i], index);
            }
        }

        public List<int> GetIntEntriesList(string section, string prefix, int index = 0)
        {
            List<int> list = null;
            int i = 0;
            for (; ; )
            {
                // Stops at the first name with no value at position index; a value there that is
                // not a Long is returned as -1.
                if (!EntryExists(section, $"{prefix}{i}", index))
                    break;
                var j = GetInt(section, $"{prefix}{i}", -1, index);
                if (list == null)
                    list = new List<int>();
                list.Add(j);
                i++;
            }
            return list;
        }

        /// <summary>
        /// Returns null instead of an empty file when the text has no section header or cannot be
        /// parsed.
        /// </summary>
        public static IniFile FromString(String from)
        {
            IniFile inf = new IniFile();
            if (!inf.LoadFromString(from))
                return null;
            return inf;
        }
    }
}
