/*
 * String helpers: a small scanf-style parser, substring searches, culture-aware replace and
 * contains, enum parsing and UTF-16 conversion. Scan walks the input and the format together and
 * returns the parsed values as a list. Between and FindBetween share the same index logic; one
 * returns the text and the other its start and length.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace Utils
{
    public static class StringExtensions
    {
        /// <summary>
        /// Literal format characters must match the input one for one. The first mismatch, or any
        /// exception, stops scanning and returns what was parsed so far.
        /// </summary>
        public static List<object> Scan(this string str, string frm)
        {
            List<object> rl = new List<object>();

            #region read

            try
            {
                int i, j;
                for (i = 0, j = 0; i < str.Length && j < frm.Length; ++i, j++)
                {
                    // A trailing '%' with nothing after it is compared as a literal.
                    if (frm[j] == '%' && (j + 1) < frm.Length)
                    {
                        char ch = frm[++j];
                        switch (ch)
                        {
                            // %e, %h and unknown letters consume nothing here, so the loop's
                            // increment skips one input character unchecked.
                            case 'e': continue;
                            case 'h': continue;

                            case 'd':
                            case 'i':
                                // Collects an optional leading minus and digits; at the first
                                // other character, i steps back so the loop increment lands on it.
                                // For example, "x=-42;" with "x=%d;" yields -42 and then matches
                                // ';'.
                                string numi = "";
                                for (; i < str.Length; ++i)
                                {
                                    if ((str[i] == '-' && numi == "") || (str[i] >= '0' && str[i] <= '9')) { numi += str[i]; continue; }
                                    i--;
                                    break;
                                }

                                int ret;
                                // An empty or unparsable run, such as a lone "-" or a value that
                                // overflows int, adds nothing, and scanning continues.
                                if (numi.IsNullOrEmpty() || !int.TryParse(numi, out ret)) { continue; }
                                rl.Add(ret);
                                continue;

                            case 'u':
                                string numu = "";
                                for (; i < str.Length; ++i)
                                {
                                    if ((str[i] == '-' && numu == "") || (str[i] >= '0' && str[i] <= '9')) { numu += str[i]; continue; }
                                    i--;
                                    break;
                                }

                                if (numu.IsNullOrEmpty()) continue;

                                uint retu;
                                // Values that fit uint are kept as they are. A negative int is
                                // cast to its two's complement bits, so in an unchecked context
                                // "-1" gives 4294967295.
                                if (uint.TryParse(numu, out retu))
                                {
                                    rl.Add(retu);
                                }
                                else
                                {
                                    int retw;
                                    if (int.TryParse(numu, out retw))
                                    {
                                        rl.Add((UInt32)retw);
                                    }
                                }
                                continue;

                            case 'f':
                            case 'g':
                                string numf = "";
                                for (; i < str.Length; ++i)
                                {
                                    if ((str[i] == '-' && numf == "") || (str[i] >= '0' && str[i] <= '9')) { numf += str[i]; continue; }
                                    // Both '.' and ',' count as the decimal point, so "3,5" and
                                    // "3.5" both give 3.5m. A run that decimal.Parse rejects, such
                                    // as "1.2.3", throws and ends scanning through the outer
                                    // catch.
                                    if (str[i] == '.' || str[i] == ',') { numf += "."; continue; }
                                    i--;
                                    break;
                                }

                                if (numf == "") continue;
                                rl.Add(decimal.Parse(numf, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture));
                                continue;

                            default: continue;
                        } //switch
                    }

                    // Reached only for literal format characters.
                    if (frm[j] != str[i]) break;
                } //scan loop

            }
            catch
            {
            }

            #endregion

            return rl;
        }

        public static int IndexOfNth(this string str, string value, int nth = 1)
        {
            if (nth <= 0) throw new ArgumentException("Can not find the zeroth index of substring in string. Must start with 1");
            // Each later search starts one past the previous hit, so matches may overlap:
            // "aaa".IndexOfNth("aa", 2) is 1.
            int idx = str.IndexOf(value);
            for (int i = 1; i < nth; ++i)
            {
                if (idx == -1) return -1;
                idx = str.IndexOf(value, idx + 1);
            }
            return idx;
        }

        public static string RemoveLast(this string str)
        {
            // An empty string throws, because Remove(-1) is out of range.
            return str.Remove(str.Length - 1);
        }

        public static string CapitalizeFirstLetter(this string str)
        {
            return str.IsNullOrEmpty()
                     ? str
                     : str.Substring(0, 1).ToUpper(CultureInfo.InvariantCulture) + str.Substring(1);
        }

        public static string ReplaceBetween(this string str, char begin, char end, string replacament = "")
        {
            // begin and end are prefixed with a backslash so that characters such as '(' or '['
            // match literally. The lazy .*? removes each shortest span, then runs of spaces
            // collapse to one, so "a (b) c" with '(' and ')' gives "a c".
            Regex regex = new Regex(string.Format(@"\{0}.*?\{1}", begin, end));
            return new Regex(" +").Replace(regex.Replace(str, replacament), " ");
        }

        public static string Between(this string str, string begin = null, string end = null, StringComparison comparison = StringComparison.InvariantCulture)
        {
            int bl = (begin ?? string.Empty).Length;

            // With no begin, bi is 0. If begin is not found, IndexOf gives -1 and bi becomes bl -
            // 1, which the next check rejects. For example, "key=[v]" with "[" and "]" gives bi 5,
            // ei 6, and the result "v".
            int bi = !begin.IsNullOrEmpty() ? str.IndexOf(begin, comparison) + bl : 0;
            if (bi < bl) return "";

            int ei = !end.IsNullOrEmpty() ? str.IndexOf(end, bi, comparison) : str.Length;
            if (ei < 0) return "";

            return str.Substring(bi, ei - bi);
        }

        public static Tuple<int, int> FindBetween(this string str, string begin = null, string end = null, StringComparison comparison = StringComparison.InvariantCulture)
        {
            int bl = (begin ?? string.Empty).Length;

            // Same start and end logic as Between. It returns the start and length of the same
            // span, or null where Between returns an empty string because begin or end is not
            // found.
            int bi = !begin.IsNullOrEmpty() ? str.IndexOf(begin, comparison) + bl : 0;
            if (bi < bl) return null;

            int ei = !end.IsNullOrEmpty() ? str.IndexOf(end, bi, comparison) : str.Length;
            if (ei < 0) return null;

            return new Tuple<int, int>(bi, ei - bi);
        }

        /// <summary>
        /// Matching honours comparisonType, so "xABCy" with "abc", "-" and OrdinalIgnoreCase gives
        /// "x-y". Replaced text is never searched again.
        /// </summary>
        public static string Replace(this string str, string oldValue, string newValue, StringComparison comparisonType)
        {
            // Check inputs.
            if (str == null)
            {
                // Same as original .NET C# string.Replace behavior.
                throw new ArgumentNullException("str");
            }
            if (str.Length == 0)
            {
                // Same as original .NET C# string.Replace behavior.
                return str;
            }
            if (oldValue == null)
            {
                // Same as original .NET C# string.Replace behavior.
                throw new ArgumentNullException("oldValue");
            }
            if (oldValue.Length == 0)
            {
                // Same as original .NET C# string.Replace behavior.
                throw new ArgumentException("String cannot be of zero length.");
            }

            // Prepare string builder for storing the processed string.
            StringBuilder resultStringBuilder = new StringBuilder(str.Length);

            // Analyze the replacement: replace or remove.
            bool isReplacementNullOrEmpty = string.IsNullOrEmpty(newValue);

            // Replace all values.
            const int valueNotFound = -1;
            int foundAt;
            int startSearchFromIndex = 0;
            while ((foundAt = str.IndexOf(oldValue, startSearchFromIndex, comparisonType)) != valueNotFound)
            {
                // Append all characters until the found replacement.
                int charsUntilReplacment = foundAt - startSearchFromIndex;
                bool isNothingToAppend = charsUntilReplacment == 0;
                if (!isNothingToAppend)
                    resultStringBuilder.Append(str, startSearchFromIndex, charsUntilReplacment);

                // Process the replacement.
                if (!isReplacementNullOrEmpty)
                    resultStringBuilder.Append(newValue);

                // Prepare start index for the next search.
                // This needed to prevent infinite loop, otherwise method always start search
                // from the start of the string. For example: if an oldValue == "EXAMPLE", newValue == "example"
                // and comparisonType == "any ignore case" will conquer to replacing:
                // "EXAMPLE" to "example" to "example" to "example" … infinite loop.
                startSearchFromIndex = foundAt + oldValue.Length;
                if (startSearchFromIndex == str.Length)
                {
                    // It is end of the input string: no more space for the next search.
                    // The input string ends with a value that has already been replaced.
                    // Therefore, the string builder with the result is complete and no further action is required.
                    return resultStringBuilder.ToString();
                }
            }

            // Append the last part to the result.
            int charsUntilStringEnd = str.Length - startSearchFromIndex;
            resultStringBuilder.Append(str, startSearchFromIndex, charsUntilStringEnd);
            return resultStringBuilder.ToString();
        }

        public static bool Contains(this String source, string toCheck, StringComparison comp)
        {
            // A null source makes the null-conditional yield null, and null >= 0 is false, so the
            // result is false.
            return source?.IndexOf(toCheck, comp) >= 0;
        }

        public static T EnumParse<T>(this string value, bool ignorecase = true)
        {
            // Whitespace is trimmed first. Null or blank input, or a T that is not an enum,
            // throws, and Enum.Parse throws for text it cannot parse.
            if (value == null) throw new ArgumentNullException("value");
            value = value.Trim();
            if (value.IsEmpty()) throw new ArgumentException("Must specify valid information for parsing in the string.", "value");
            Type t = typeof(T);
            if (!t.IsEnum) throw new ArgumentException("Type provided must be an Enum.", "T");
            return (T)Enum.Parse(t, value, ignorecase);
        }

        /// <summary>
        /// Performs the same checks as EnumParse, but every failure returns defValue. Enum.TryParse
        /// also accepts numeric text, so "7" parses even if no member has that value.
        /// </summary>
        public static T TryEnumParse<T>(this string value, T defValue, bool ignorecase = true) where T : struct
        {
            if (value == null) return defValue;
            value = value.Trim();
            if (value.IsEmpty()) return defValue;
            if (!typeof(T).IsEnum) return defValue;
            T val;
            if (!Enum.TryParse(value, ignorecase, out val)) return defValue;
            return val;
        }

        public static bool IsNullOrEmpty(this string value)
        {
            return value == null || value.Length <= 0;
        }

        /// <summary>
        /// Throws on null, unlike IsNullOrEmpty.
        /// </summary>
        public static bool IsEmpty(this string value)
        {
            return value.Length <= 0;
        }

        public static byte[] ToUtf16ByteArray(this string value)
        {
            // Encoding.Unicode is little-endian UTF-16 without a byte order mark. A null value
            // throws inside and yields null.
            try { return Encoding.Unicode.GetBytes(value); }
            catch { }
            return null;
        }

        public static string ToUnicodeString(this byte[] bytes, string defValue = "")
        {
            // Null bytes yield defValue. An odd trailing byte decodes to a replacement character
            // instead of failing.
            try { return Encoding.Unicode.GetString(bytes); }
            catch { }
            return defValue;
        }
    }
}
