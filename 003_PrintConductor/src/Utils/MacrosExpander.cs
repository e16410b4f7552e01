/*
 * Expands bracketed macros in a template string by asking the OnMacro callback for each
 * replacement. A macro may carry an argument list in parentheses, and nested brackets inside a
 * macro are matched rather than expanded.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;

namespace Utils
{
    public class MacrosExpander
    {
        /// <summary>
        /// Called with the macro name and its argument text, or null when there are no parentheses;
        /// returning null keeps the macro text as written.
        /// </summary>
        public Func<string, string, string> OnMacro;

        char leftBracket = '{', rightBracket = '}';
        public char LeftBracket { get { return leftBracket; } set { leftBracket = value; } }
        public char RightBracket { get { return rightBracket; } set { rightBracket = value; } }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public string Expand(string template, string defValue = null)
        {
            // A null or empty template, or a missing callback, yields null rather than the
            // template.
            if (template.IsNullOrEmpty() || OnMacro == null)
                return null;

            var result = new StringBuilder();
            try
            {
                for (int i = 0; i < template.Length; i++)
                {
                    if (template[i] == LeftBracket)
                    {
                        int nextIndex = i + 1;
                        // braceCnt counts nested opening brackets so that "{a{b}c}" ends at its
                        // last '}' and passes "a{b}c" whole as the name.
                        int j = nextIndex; int braceCnt = 0;

                        for (; j < template.Length; j++)
                        {
                            if (template[j] == LeftBracket)
                            {
                                ++braceCnt;
                                continue;
                            }

                            if (template[j] != RightBracket)
                                continue;

                            if (braceCnt > 0)
                            {
                                --braceCnt;
                                continue;
                            }

                            string args = null;
                            string macroName = template.Substring(nextIndex, j - nextIndex);  // substring [from, to)

                            // "date(yyyy)" splits into the name "date" and the args "yyyy"; a
                            // trailing ')' with no '(' leaves the name unsplit.
                            if (macroName.Last() == ')')
                            {
                                int parenthIdx = macroName.IndexOf('(');
                                if (parenthIdx >= 0)
                                {
                                    args = macroName.Substring(parenthIdx + 1, macroName.Length - parenthIdx - 2);
                                    macroName = macroName.Substring(0, parenthIdx);
                                }
                            }

                            // For example, with a callback returning "2024" for the name "year",
                            // the template "x{year}y" expands to "x2024y".
                            string mv = OnMacro(macroName, args);
                            if (mv == null)
                                result.Append(template.Substring(nextIndex - 1, j - nextIndex + 2));
                            else
                                result.Append(mv);

                            // -1 marks that a closing bracket was found, so the unmatched-tail
                            // append below is skipped; setting i to j then makes the outer loop
                            // resume just past the '}'.
                            nextIndex = -1;
                            break;
                        }

                        // When there is no closing bracket, j ends at the length; the opening
                        // bracket and the text after it are appended as they are.
                        i = j;
                        if (nextIndex > 0)
                            result.Append(template.Substring(nextIndex - 1));
                    }
                    else
                    {
                        result.Append(template[i]);
                    }
                }
            }
            catch
            {
                // An exception, such as the one from Last() on an empty macro "{}", returns
                // defValue, or the unexpanded template when defValue is null.
                return defValue ?? template;
            }

            return result.ToString();
        }
    };
}
