/*
 * Cleans up a multi-line string for display: each line is trimmed, blank lines are dropped, and
 * the rest are rejoined with Constants.CR and Constants.LF. Non-string values pass through
 * unchanged, as does text with no non-blank lines.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Data;

namespace Utils.Controls
{
    public class DelimitedTextConverter : IValueConverter
    {
        #region IValueConverter

        public object Convert(object value, Type TargetType, object parameter, CultureInfo culture)
        {
            var s = value as string;
            if (s != null)
            {
                //## Trim the empty lines out of the source string.
                var sourceArgs = new List<string>
                    (s.Split('\n').Select(p => p.Trim()).Where(p => !p.IsNullOrEmpty()));
                // String.Trim also strips the '\r' left at each line end by splitting on '\n'
                // alone, so CRLF and LF input give the same lines.
                if (!sourceArgs.IsNullOrEmpty())
                {
                    var result = "";
                    sourceArgs.ForEach(x => result += x + Constants.CR + Constants.LF);
                    return result.RemoveLast().RemoveLast();
                }
            }
            return value;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Conversion runs only one way, so a binding that writes back through this converter
            // throws.
            throw new NotSupportedException();
        }
        #endregion //IValueConverter
    }
}
