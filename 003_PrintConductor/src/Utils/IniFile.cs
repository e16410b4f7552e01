/*
 * Keeps an INI-style configuration in memory as sections of named entries, each entry holding a
 * list of typed values, and reads and writes it as text. Loading trims each line, skips blanks and
 * ';' comments, opens or reuses a section on a "[name]" line, and splits "name=value" lines into
 * comma-separated tokens. Value.FromString types each token by its prefix or shape, and a "blob"
 * token then takes the following lines up to "endblob". Saving and ToString write sections in
 * dictionary order and entries sorted by name, using Value.ToString so values come back out in the
 * prefixed forms FromString reads. Typed getters fall back to a default when the section, name,
 * index or type does not match, and setters go through GetOrCreateInternalValue, which creates
 * missing sections and entries.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Linq;
using System.Globalization;

namespace Utils {
	public class IniFile {
		/// <summary>
		/// One typed token; type decides which runtime type value holds: string, a boxed integer,
		/// decimal, bool or byte[].
		/// </summary>
		public class Value {
			public Valuetype type;
			/// <summary>
			/// Composite format used only for Long output; hex parsing and SetLong set it, and null
			/// means plain decimal.
			/// </summary>
			public string format;
			public object value;

			public Value(string from) {
				FromString(from);
			}

			/// <summary>
			/// Byte arrays are cloned so a copied blob has its own buffer; every other value shares
			/// the same object reference.
			/// </summary>
			public Value(Value rhs) {
				type = rhs.type;
				format = rhs.format;
				value = (rhs.value is byte[] bytes) ? bytes.Clone() : rhs.value;
			}

			/// <summary>
			/// Branch order matters: a quoted "-1" must stay a string, "0x" must be tested before
			/// the digit branch because '0' is a digit, and "false" must be tested before the 'f'
			/// float prefix.
			/// </summary>
			public void FromString(string from) {
				// An empty string, which the tokenizer yields for an empty unquoted field, falls
				// through to Unknown.
				char chr = from.Length > 0 ? from[0] : '\0';
				if (from.StartsWith("\"") && from.EndsWith("\"")) {  // string
					type = Valuetype.String;
					value = from.Substring(1, from.Length - 2);
				} else if (from.Length > 2 && chr == '0' && (from[1] == 'x' || from[1] == 'X')) {  // hex (cfg)
					type = Valuetype.Long;
					value = Int64.TryParse(from.Remove(0, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out long i) ? i : 0;
					// "0x1F" parses to 31 and gets "0x{0:X8}", so it is written back as
					// "0x0000001F"; a negative number viewed as ulong exceeds 0xFFFFFFFF and gets
					// 16 digits.
					format = ((ulong) (long) value <= 0xFFFFFFFF) ? "0x{0:X8}" : "0x{0:X16}";
				} else if (chr == '-' || Char.IsDigit(chr)) {  // int / float
					// Any '.' makes the token a decimal, so "1.5" is Float and "12" is Long; a
					// failed parse stores 0 rather than marking the token Unknown.
					if (from.Contains(".")) { // float
						type = Valuetype.Float;
						value = Decimal.TryParse(from, NumberStyles.Any, CultureInfo.InvariantCulture, out decimal d) ? d : (decimal) 0.0f;
					} else {  // int 
						type = Valuetype.Long;
						value = Int64.TryParse(from, out long i) ? i : 0;
					}
				} else if (from.Equals("true", StringComparison.InvariantCultureIgnoreCase)) {  // true
					type = Valuetype.Boolean;
					value = true;
				} else if (from.Equals("false", StringComparison.InvariantCultureIgnoreCase)) { // false
					type = Valuetype.Boolean;
					value = false;
				} else if (chr == '#') {  // hex
					type = Valuetype.Long;
					value = Int64.TryParse(from.Remove(0, 1), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out long i) ? i : 0;
				} else if (chr == 'f') {  // float
					type = Valuetype.Float;
					value = Decimal.TryParse(from.Remove(0, 1), NumberStyles.Any, CultureInfo.InvariantCulture, out decimal f) ? f : (decimal) 0.0f;
				} else if (from == ("blob")) {
					type = Valuetype.Blob;
				} else {
					// ValuesFromString drops Unknown tokens, so such a value never reaches an
					// entry loaded from text.
					type = Valuetype.Unknown;  // incorrect entry, name exists but the value is invalid.
				}
			}

			public override string ToString() {
				switch (type) {
					case Valuetype.Long:
						// A boxed Int32, as SetValue stores for int, must be unboxed as int, which
						// is why the type code is checked before the cast.
						if (!format.IsNullOrEmpty()) {
							// The stored format may already begin with "0x" (for example
							// "0x{0:X8}"); the prefix is only added when the text lacks it.
							string hexText = String.Format(format, (Type.GetTypeCode(value.GetType()) == TypeCode.Int32) ? (int) value : (long) value);
							return hexText.StartsWith("0x", StringComparison.OrdinalIgnoreCase) ? hexText : "0x" + hexText;
						}
						break;
					case Valuetype.Float:
						return "f" + value.ToString().Replace(',', '.');  // assume the "." delimiter, replace ',' with ".".
					case Valuetype.String:
						// Quotes, CR and LF are swapped for private-use characters so the string
						// stays one quoted token on one line; tokenizeString maps them back when
						// reading.
						return '"' + (value as string).Replace('"', '\uE022').Replace('\r', '\uE00D').Replace('\n', '\uE00A') + '"';
					case Valuetype.Blob:
						// If encoding fails, control falls through to value.ToString below.
						if (FlatedBase64.Encode(value as byte[], out string encodedBuffer)) {
							return "blob" + encodedBuffer + "endblob";
						}
						break;
				}
				// Booleans print as "True"/"False", which FromString matches case-insensitively; a
				// Long without format prints in plain decimal.
				return value.ToString();
			}
		}

		private class Section {
			public string name;
			public Dictionary<string, Entry> storage;

			/// <summary>
			/// Entries are sorted by culture-sensitive name comparison, so the saved order does not
			/// depend on insertion order.
			/// </summary>
			public List<Entry> GetSortedStorage() {
				var list = storage.Values.ToList();
				list.Sort((x, y) => x.name.CompareTo(y.name));
				return list;
			}

			public Section() {
				storage = new Dictionary<string, Entry>();
			}
		}

		public enum Valuetype {
			/// <summary>
			/// Unknown is -1; the others number from 0 in declaration order.
			/// </summary>
			String, Long, Float, Blob, Boolean, Unknown = -1
		}

		public class Entry {
			public string name;
			/// <summary>
			/// Holds the comma-separated values of one line; the index argument of the getters and
			/// setters selects from this list.
			/// </summary>
			public List<Value> values;

			public bool IsEmpty() {
				return (values.Count == 0);
			}

			/// <summary>
			/// Deep copy: each Value goes through the copy constructor, so the source entry's list
			/// and blobs are not shared.
			/// </summary>
			public void Assign(Entry rhs) {
				name = rhs.name;
				values.Clear();
				foreach (var r in rhs.values) {
					values.Add(new Value(r));
				}
			}

			/// <summary>
			/// Takes one token off the front of from, returns it and leaves the rest in from; it
			/// returns null once from is empty, which ends the loop in the overload below. For "\"a
			/// b\", 5" it returns "\"a b\"" with its quotes kept so FromString types it as String,
			/// and from becomes "5".
			/// </summary>
			private string tokenizeString(ref string from) {
				if (from == "") return null;
				string result = "", ss = from;
				int pos = 0;

				if (ss.Length > 0 && ss[0] == '"') {
					result = "\"";
					pos++;
					// parse quoted string
					while (pos < ss.Length) {
						if (ss[pos] == '"') {
							result += '"';
							pos++;
							break;
						}

						switch (ss[pos]) {
							case (char) 0xE00A:
								result += '\n';
								break;
							case (char) 0xE00D:
								result += '\r';
								break;
							case (char) 0xE022:
								result += '"';
								break;
							default:
								result += ss[pos];
								break;
						}
						pos++;
					}

					// An unterminated quoted token gets a closing quote so it still types as
					// String.
					if (result.EndsWith("\"") == false) {
						result += '"';
					}
				} else {
					// parse unquoted string
					while (pos < ss.Length) {
						if (ss[pos] == ',') {
							pos++;
							break;
						}

						result += ss[pos];
						pos++;
					}
				}

				// For unquoted fields this strips the spaces around the text; a quoted result
				// begins and ends with a quote, so its content is untouched.
				result = result.Trim();

				// truncate leading spaces and the delimiter (if we have any)
				while ((pos < ss.Length) && ((ss[pos] <= 0x20) || (ss[pos] == ','))) pos++;

				// Because the loop above also skips commas, consecutive delimiters collapse:
				// "1,,2" yields only "1" and "2".
				if (pos < ss.Length) {
					from = ss.Substring(pos);
				} else {
					from = "";
				}

				return result;
			}

			private string[] tokenizeString(string from) {
				var list = new List<string>();
				string value;
				while ((value = tokenizeString(ref from)) != null) {
					list.Add(value);
				}
				return list.ToArray();
			}

			/// <summary>
			/// Appends to the existing values rather than replacing them.
			/// </summary>
			public void ValuesFromString(string from) {
				foreach (var str in tokenizeString(from)) {
					var value = new Value(str);
					if (value.type != Valuetype.Unknown) {
						values.Add(value);
					}
				}
			}

			public override string ToString() {
				// A blob entry writes only its first value; the others are joined with ", ".
				if (values[0].type == Valuetype.Blob) {
					return (values[0] as Value).ToString();
				}

				string str = "";
				foreach (var v in values) {
					if (str != "") {
						str += ", ";
					}
					str += v.ToString();
				}

				return str;
			}

			public Entry() {
				values = new List<Value>();
			}
		}

		private Encoding encoding;
		/// <summary>
		/// Keyed by section name with the default case-sensitive comparer.
		/// </summary>
		private Dictionary<string, Section> storage;
		public Encoding Encoding {
			get { return encoding; }
			set { encoding = value; }
		}

		public bool IsEmpty() {
			return (storage.Count == 0);
		}

		public int GetSectionCount() {
			return storage.Count;
		}

		public void Clear() {
			storage.Clear();
		}

		/// <summary>
		/// Any exception, such as a missing file, gives false.
		/// </summary>
		public bool LoadFromFile(string filepath) {
			try {         // try to read
				var ins = new FileStream(filepath, FileMode.Open, FileAccess.Read);
				return LoadFromStream(ins);
			} catch {
			}
			return false;
		}

		public bool LoadFromString(string str) {
			using var ins = Func.StreamFromString(str);
			return LoadFromStream(ins);
		}

		/// <summary>
		/// Disposing the reader also closes the stream that was passed in.
		/// </summary>
		public bool LoadFromStream(Stream ins) {
			try {  // try to read
				using var txtRd = new StreamReader(ins, Encoding);

				return LoadFromStream(txtRd);
			} catch {
			}
			return false;
		}

		public bool LoadFromStream(TextReader txtRd) {
			try {  // try to read
				// A leading U+FEFF, such as ToString(true) writes, is dropped so that the first
				// line can still begin with '['.
				if (txtRd.Peek() == 0xFEFF) {
					txtRd.Read();  // this is BOM
				}

				// Stays null until the first header, so entries above any section are ignored.
				Section section = null;
				string line;

				while ((line = txtRd.ReadLine()) != null) {
					line = line.Trim();

					if (line == "" || line[0] == ';') // empty line or comments
					{
						continue;
					}

					if ((line.StartsWith("[")) && (line.EndsWith("]"))) {          // is section header?
						line = line.Substring(1, line.Length - 2);      // truncate []

						// A repeated header reuses the existing section; loading never clears
						// storage, so several loads merge.
						if (storage.TryGetValue(line, out section) == false) {
							section = new Section {
								name = line
							};

							storage[line] = section;
						}
					} else if (section != null && Char.IsLetter(line[0])) {        // is a correct entry? Also we must check section
						// Splits at the first '=' only, so a quoted value may itself contain '='.
						var str = line.Split(new[] { '=' }, 2);
						if (str.Length == 2) {
							var entry = new Entry {
								name = str[0].Trim()
							};
							entry.ValuesFromString(str[1]);

							if (!entry.IsEmpty()) {
								// Following lines, trimmed, are joined until a line reading
								// "endblob" or the end of input.
								if (entry.values[0].type == Valuetype.Blob) {      // blob always has 1 value total
									string blobLine = "";
									while ((line = txtRd.ReadLine()) != null) {
										line = line.Trim();
										if (line == "endblob") break;
										blobLine += line;
									}

									var strm = new MemoryStream();
									// If decoding fails, the whole entry is skipped and not
									// stored.
									if (FlatedBase64.Decode(blobLine, strm) == false) continue;
									entry.values[0].value = strm.ToArray();
								}

								// A later line with the same name replaces the earlier entry.
								section.storage[entry.name] = entry;
							}
						}
					}
				}
				// True if any section exists, including sections from earlier loads.
				return !IsEmpty();
			} catch {
			}
			return false;
		}



		public bool SaveToFile(string filepath) {
			try {
				// OpenOrCreate followed by SetLength(0) truncates an existing file before writing.
				var outs = new FileStream(filepath, FileMode.OpenOrCreate, FileAccess.Write);
				outs.SetLength(0);  // clear old data, if any.
				return SaveToStream(outs);
			} catch {
			}
			return false;
		}

		public bool SaveToStream(Stream outs) {
			// Disposing the writer flushes the text and closes outs.
			try {
				using TextWriter txtWr = new StreamWriter(outs, Encoding);

				foreach (var s in storage.Values) {  // enum sections
					// First() is evaluated again on each pass and compared by reference.
					if (s != storage.Values.First()) {  // no empty line before first section
						txtWr.WriteLine("");    // add empty line between sections
					}
					txtWr.WriteLine('[' + s.name + ']');  // write section name

					foreach (var e in s.GetSortedStorage()) { // enum entries in the section
						txtWr.WriteLine(e.name + '=' + e.ToString());  // write entry name and its value(s)
					}
				}
			} catch {
				return false;
			}
			return true;
		}

		public override string ToString() {
			return ToString(true);
		}

		/// <summary>
		/// Uses LF line ends, unlike SaveToStream's WriteLine; on an exception it returns the type
		/// name from base.ToString.
		/// </summary>
		public string ToString(bool writeBOM) {
			try {
				var txtWr = writeBOM ? new StringBuilder("\uFEFF") : new StringBuilder();

				foreach (var s in storage.Values) {  // enum sections
					if (s != storage.Values.First()) {  // no empty line before first section
						txtWr.Append("\x0A");    // add empty line between sections
					}
					txtWr.Append('[' + s.name + "]\x0A");  // write section name

					foreach (var e in s.GetSortedStorage()) { // enum entries in the section
						txtWr.Append(e.name + '=' + e.ToString() + "\x0A");  // write entry name and its value(s)
					}
				}
				return txtWr.ToString();
			} catch {
			}
			return base.ToString();
		}

		//----------------------------------------

		public long GetLong(string section, string name, long defValue, int index = 0) {
			// Only Long values count; a Float or String gives defValue. An index of -1 reads the
			// last value.
			var v = GetInternalValue(section, name, index);

			if (v is not null) {
				if (v.type == Valuetype.Long) {
					return Convert.ToInt64(v.value);
				}
			}
			return defValue;
		}

		public ulong GetULong(string section, string name, ulong defValue, int index = 0) {
			// The cast reinterprets bits, so a stored -1 reads back as ulong.MaxValue.
			return (ulong) GetLong(section, name, (long) defValue, index);
		}

		public int GetInt(string section, string name, int defValue, int index = 0) {
			// A narrowing cast: a stored value outside the int range does not come back unchanged.
			return (int) GetLong(section, name, defValue, index);
		}

		public uint GetUInt(string section, string name, uint defValue, int index = 0) {
			return (uint) GetLong(section, name, defValue, index);
		}

		public List<int> GetIntList(string section, string name) {
			List<int> list = null;

			// Walks every index the entry holds; a value that is not Long adds -1, and a missing
			// entry returns null.
			for (int index = 0; EntryExists(section, name, index); ++index) {
				if (list == null) {
					list = new List<int>();
				}
				list.Add(GetInt(section, name, -1, index));
			}
			return list;
		}

		public T GetEnum<T>(string section, string name, T defValue, int index = 0) where T : struct, Enum {
			// A name is tried first, case-insensitively; otherwise the stored integer is cast to
			// T.
			string value = GetString(section, name, null, index);

			if (!value.IsNullOrEmpty()) {
				if (Enum.TryParse(value, true, out T t)) {
					return t;
				}
			}
			// fallback to number as int
			return (T) (object) GetInt(section, name, (int) (object) defValue, index);
		}

		public List<T> GetEnumList<T>(string section, string name) where T : struct, Enum {
			List<T> list = null;

			// Stops at the first value that is not a String; names that do not parse are skipped.
			for (int index = 0; EntryExists(section, name, index); ++index) {
				string value = GetString(section, name, null, index);

				if (value == null) {
					break;
				}

				if (Enum.TryParse(value, true, out T t)) {
					if (list == null) {
						list = new List<T>();
					}
					list.Add(t);
				}
			}
			return list;
		}

		public bool GetBool(string section, string name, bool defValue, int index = 0) {
			var v = GetInternalValue(section, name, index);

			if (v is not null) {
				if (v.type == Valuetype.Boolean) {
					return (bool) v.value;
				} else if (v.type == Valuetype.Long) {
					// Accepts Long values as well, which is how SetValue stores a bool (1 or 0).
					return Convert.ToInt64(v.value) != 0;
				}
			}
			return defValue;
		}

		public decimal GetFloat(string section, string name, decimal defValue, int index = 0) {
			var v = GetInternalValue(section, name, index);

			if (v is not null) {
				if (v.type == Valuetype.Float) {
					return Convert.ToDecimal(v.value);
				} else if (v.type == Valuetype.Long) {
					// A Long value is widened to decimal.
					return Convert.ToInt64(v.value);
				}
			}
			return defValue;
		}

		public string GetString(string section, string name, string defValue = "", int index = 0) {
			var v = GetInternalValue(section, name, index);

			if (v is not null) {
				if (v.type == Valuetype.String) {
					return v.value.ToString();
				}
			}
			return defValue;
		}

		public List<string> GetStringList(string section, string name, List<string> defValue = null) {
			List<string> list = null;

			// Stops at the first index that is missing or not a String; an empty result returns
			// defValue.
			for (int index = 0; ; ++index) {
				string i = GetString(section, name, null, index);
				if (i == null) {
					break;
				}
				if (list == null) {
					list = new List<string>();
				}
				list.Add(i);
			}
			return list.IsNullOrEmpty() ? defValue : list;
		}

		public byte[] GetBlob(string section, string name) {
			var v = GetInternalValue(section, name, 0);
			// Only value index 0 is checked, matching SetBlob.
			if (v is { type: Valuetype.Blob }) {
				return v.value as byte[];
			}
			return null;
		}

		public object GetValue(string section, string name, int index = 0) => GetInternalValue(section, name, index)?.value ?? null;

		public void SetLong(string section, string name, long value, int index = 0, string format = null) {
			// Overwrites whatever type the slot had; a null format makes ToString write plain
			// decimal.
			if (GetOrCreateInternalValue(section, name, index) is { } v) {
				v.type = Valuetype.Long;
				v.format = format;
				v.value = value;
			}
		}

		public void SetULong(string section, string name, ulong value, int index = 0, string format = null) {
			// Bits are reinterpreted, so ulong.MaxValue is stored as -1.
			SetLong(section, name, (long) value, index, format);
		}

		public void SetInt(string section, string name, int value, int index = 0, string format = null) {
			SetLong(section, name, value, index, format);
		}

		public void SetUInt(string section, string name, uint value, int index = 0, string format = null) {
			SetLong(section, name, value, index, format);
		}

		public void SetIntList(string section, string name, List<int> list) {
			if (list.IsNullOrEmpty() == false) {
				// Writes indexes 0 to n-1 only; values already past the list's length stay in the
				// entry.
				int index = 0;
				foreach (var i in list) {
					SetInt(section, name, i, index++);
				}
			}
		}

		public void SetEnum<T>(string section, string name, T value, int index = 0) where T : Enum {
			// Enum.GetName returns null for an undefined value, which SetString stores as "".
			SetString(section, name, Enum.GetName(typeof(T), value), index);
		}

		public void SetEnumList<T>(string section, string name, List<T> list) where T : Enum {
			if (list.IsNullOrEmpty() == false) {
				int index = 0;
				foreach (var i in list) {
					SetString(section, name, i.ToString(), index++);
				}
			}
		}

		public void SetBool(string section, string name, bool value, int index = 0) {
			// Leaves format untouched; it is only read for Long values.
			if (GetOrCreateInternalValue(section, name, index) is { } v) {
				v.type = Valuetype.Boolean;
				v.value = value;
			}
		}

		public void SetFloat(string section, string name, decimal value, int index = 0) {
			if (GetOrCreateInternalValue(section, name, index) is { } v) {
				v.type = Valuetype.Float;
				v.value = value;
			}
		}

		public void SetString(string section, string name, string value, int index = 0) {
			if (GetOrCreateInternalValue(section, name, index) is { } v) {
				v.type = Valuetype.String;
				v.value = value ?? "";
			}
		}

		public void SetStringList(string section, string name, List<string> list) {
			if (list.IsNullOrEmpty() == false) {
				int index = 0;
				foreach (var i in list) {
					SetString(section, name, i, index++);
				}
			}
		}

		public void AddStringList(string section, string name, List<string> list) {
			if (list.IsNullOrEmpty() == false) {
				var entry = GetEntry(section, name);
				if (entry == null) {
					SetStringList(section, name, list);
					return;
				}
				// Index equal to the current count is accepted by GetOrCreateInternalValue as an
				// append, so the new strings go after the existing ones.
				int index = entry.values.Count;

				foreach (var i in list) {
					SetString(section, name, i, index++);
				}
			}
		}

		public void SetBlob(string section, string name, byte[] value) {
			// Always writes value index 0.
			if (GetOrCreateInternalValue(section, name) is { } v) {
				v.type = Valuetype.Blob;
				v.value = value;
			}
		}

		public void SetValue(string section, string name, object value, int index = 0) {
			// Null is ignored, leaving any existing value as it was.
			if (value == null) return;

			if (GetOrCreateInternalValue(section, name, index) is { } v) {
				// Dispatches on the runtime type name; a bool is stored as Long 1 or 0, and other
				// types are kept as Unknown and written with object.ToString.
				switch (value.GetType().Name.ToLowerInvariant()) {
					case "string":
						v.type = Valuetype.String;
						v.value = (string) value;
						break;
					case "int32":
					case "uint32":
					case "uint64":
					case "int64":
						v.type = Valuetype.Long;
						v.value = value;
						break;
					case "decimal":
						v.type = Valuetype.Float;
						v.value = value;
						break;
					case "boolean":
						v.type = Valuetype.Long;
						v.value = (bool) value ? 1 : 0;
						break;
					default:
						v.type = Valuetype.Unknown;
						v.value = value;
						break;
				}
			}
		}

		//----------------------------------------

		/// <summary>Store and get...</summary>

		Value GetInternalValue(string section, string name, int pos) {
			// A pos of -1 selects the last value; other negative or out-of-range positions give
			// null.
			if (storage.TryGetValue(section, out var sec)) {
				if (sec.storage.ContainsKey(name)) {
					var entry = sec.storage[name];
					if (pos >= 0 && pos < entry.values.Count) return entry.values[pos];
					if (pos == -1) return entry.values.Last();
				}
			}
			return null;
		}

		/// <summary>
		/// A new entry is seeded with one Long 0 so it is never empty. A negative pos appends to an
		/// existing entry, pos equal to Count appends, and a larger pos returns null, so the
		/// setters cannot leave gaps. For example, with two values, pos 2 appends and pos 3 does
		/// nothing.
		/// </summary>
		Value GetOrCreateInternalValue(string section, string name, int pos = 0) {
			if (storage.TryGetValue(section, out var sec) == false) {
				sec = new Section {
					name = section
				};
				storage[section] = sec;
			}

			Entry entry;
			if (sec.storage.ContainsKey(name)) {
				entry = sec.storage[name];
			} else {
				entry = new Entry {
					name = name
				};
				entry.ValuesFromString("0");
				sec.storage[name] = entry;
				// For a new entry, a negative pos reuses the seeded value instead of appending a
				// second one.
				if (pos < 0) pos = 0;
			}

			if (pos < 0) pos = entry.values.Count;

			if (pos < entry.values.Count) {
				return entry.values[pos];
			} else if (pos == entry.values.Count) {
				var v = new Value("0");
				entry.values.Add(v);
				return v;
			}
			return null;
		}

		//----------------------------------------

		public List<string> EnumSections(string section = null) {
			// The filter compares only min(filter, name) characters, case-insensitively, so
			// "Print" matches both "Printer" and "Pr"; an empty result is returned as null.
			var result = new List<string>();

			foreach (var i in storage.Values) {
				if (section.IsNullOrEmpty() == false) {
					int len = Math.Min(section.Length, i.name.Length);
					if (String.Compare(section, 0, i.name, 0, len, StringComparison.InvariantCultureIgnoreCase) == 0)
						result.Add(i.name);
				} else {
					result.Add(i.name);
				}
			}
			return result.Count > 0 ? result : null;
		}

		public List<string> EnumNames(string section, string name = null) {
			// Null when the section is missing or has no entries; names use the same prefix rule
			// as EnumSections.
			if (storage.TryGetValue(section, out var sec) == false || sec.storage.Count == 0) {
				return null;
			}

			var result = new List<string>();
			foreach (var i in sec.storage.Values) {
				if (name.IsNullOrEmpty() == false) {
					int len = Math.Min(name.Length, i.name.Length);
					if (String.Compare(name, 0, i.name, 0, len, StringComparison.InvariantCultureIgnoreCase) == 0)
						result.Add(i.name);
				} else {
					result.Add(i.name);
				}
			}

			return result.Count > 0 ? result : null;
		}

		public bool SectionExists(string section) {
			return storage.ContainsKey(section);
		}

		public bool EntryExists(string section, string name, int pos = -1) {
			if (storage.TryGetValue(section, out var sec) == false) {
				return false;
			}
			// With the default pos of -1, only the name is checked; otherwise pos must be below
			// the value count.
			return sec.storage.ContainsKey(name) && ((pos < 0) || (pos < sec.storage[name].values.Count));
		}

		public Entry GetEntry(string section, string name) {
			if (storage.TryGetValue(section, out var sec) == false) {
				return null;
			}
			if (sec.storage.ContainsKey(name) == false) {
				return null;
			}
			// Returns the live entry, so changes to it act on this file.
			return sec.storage[name];
		}

		public void SetEntry(string section, Entry entry) {
			if (storage.TryGetValue(section, out var sec)) {
				// Stores the given object itself under entry.name, and only into a section that
				// already exists.
				sec.storage[entry.name] = entry;
			}
		}

		public bool RemoveSection(string section) {
			if (storage.ContainsKey(section)) {
				storage.Remove(section);
				return true;
			}
			return false;
		}

		public bool RenameSection(string sectionName, string newSectionName) {
			if (storage.TryGetValue(sectionName, out var sec) == false) {
				return false;
			}

			// Any section already named newSectionName is replaced.
			storage.Remove(sectionName);
			sec.name = newSectionName;
			storage[sec.name] = sec;
			return true;
		}

		public bool RemoveEntry(string section, string name) {
			if (storage.TryGetValue(section, out var sec) == false) {
				return false;
			}
			if (sec.storage.ContainsKey(name)) {
				sec.storage.Remove(name);
				return true;
			}
			return false;
		}

		//----------------------------------------

		/// <summary>Migration and copy</summary>

		public bool CopyEntryFrom(IniFile rhs, string section, string name) {
			var entry = rhs.GetEntry(section, name);
			if (entry == null) return false;

			// OverwriteExistingEntries value always true, we add an entry on failure
			GetOrCreateInternalValue(section, name);
			// The call above has created the section and entry if missing; Assign then replaces
			// the name and values with deep copies.
			var ourEntry = GetEntry(section, name);
			if (ourEntry is null) return false;

			ourEntry.Assign(entry);
			return true;
		}

		public bool CopyEntryFrom(IniFile rhs, string rhs_section, string section, string name) {
			// Reads from rhs_section but writes into section, so an entry can be copied across
			// section names.
			var entry = rhs.GetEntry(rhs_section, name);
			if (entry == null) return false;

			// OverwriteExistingEntries value always true, we add an entry on failure
			GetOrCreateInternalValue(section, name);
			var ourEntry = GetEntry(section, name);
			if (ourEntry is null) return false;

			ourEntry.Assign(entry);
			return true;
		}

		public IniFile Clone(string section = null) {
			var ini = new IniFile();
			// Copies by writing to text and parsing it back, so the clone holds no objects shared
			// with this file.
			ini.LoadFromString(ToString());

			if (!section.IsNullOrEmpty()) {
				var sections = ini.EnumSections();

				if (sections != null) {
					foreach (var s in sections) {
						// Uses the same mutual-prefix rule as EnumSections, removing every section
						// whose first min(length) characters differ.
						int len = Math.Min(section.Length, s.Length);

						// remove all sections not matched
						if (String.Compare(section, 0, s, 0, len, StringComparison.InvariantCultureIgnoreCase) != 0)
							ini.RemoveSection(s);
					}
				}
			}

			return ini;
		}

		public void Add(IniFile rhs, bool overwriteExistingEntries = true) {
			// Section and Entry objects are moved over by reference, not copied, so later edits in
			// either file show in both.
			foreach (var ls in rhs.storage.Values) {
				if (storage.ContainsKey(ls.name)) {
					var rs = storage[ls.name];

					foreach (var le in ls.storage.Values) {
						if (rs.storage.ContainsKey(le.name)) {
							if (overwriteExistingEntries) rs.storage[le.name] = le;
						} else {
							rs.storage[le.name] = le;
						}
					}
				} else {
					storage[ls.name] = ls;
				}
			}
		}

		//----------------------------------------

		/// <summary>Entries list</summary>

		public void SetStringEntriesList(List<string> list, string section, string prefix, int index = 0) {
			for (int i = 0; i < list.Count; ++i) {
				// Names are prefix plus position, e.g. "Item0", "Item1", each written at the given
				// value index.
				SetString(section, prefix + i, list[i], index);
			}
		}

		public List<string> GetStringEntriesList(string section, string prefix, int index = 0) {
			List<string> list = null;

			for (int i = 0; ; ++i) {
				// Stops at the first name that is missing, not a String, or an empty string.
				var s = GetString(section, prefix + i, null, index);
				if (s.IsNullOrEmpty()) break;

				if (list is null) list = new List<string>();
				list.Add(s);
			}
			return list;
		}

		public void SetIntEntriesList(List<int> list, string section, string prefix, int index = 0) {
			for (int i = 0; i < list.Count; ++i) {
				SetInt(section, prefix + i, list[i], index);
			}
		}

		public List<int> GetIntEntriesList(string section, string prefix, int index = 0) {
			List<int> list = null;

			// Stops at the first name lacking that index; a value that is not Long adds -1.
			for (int i = 0; EntryExists(section, prefix + i, index); ++i) {
				int v = GetInt(section, prefix + i, -1, index);

				if (list is null) list = new List<int>();
				list.Add(v);
			}
			return list;
		}

		//----------------------------------------

		public static IniFile FromString(string from) {
			var ini = new IniFile();
			// Null when loading fails or yields no section.
			if (ini.LoadFromString(from) == false) return null;
			return ini;
		}

		//----------------------------------------

		public IniFile() {
			// UTF-16 little-endian, used by both stream load and save.
			encoding = Encoding.Unicode;
			storage = new Dictionary<string, Section>();
		}
	}
}
