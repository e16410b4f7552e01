/*
 * Prepares a page-range value for display: an empty string, or one fixed string from jF2CPSJuwa,
 * becomes a translated text from T._, and every other value passes through unchanged.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Globalization;
using Utils.Localization;

namespace Utils.Controls
{
    public class PageRangeConverter : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, System.Type TargetType, object parameter, CultureInfo culture)
        {
            if (value is string)
            {
                if ((string)value == "" || (string)value == qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(23898))
                {
                    return T._(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(33054), "");
                }
            }

            return value;
        }

        public object ConvertBack(object value, System.Type targetType, object parameter, CultureInfo culture)
        {
            // Only one-way binding is supported, since several inputs map to the same translated
            // text.
            throw new NotSupportedException();
        }
    }
}
