/*
 * Turns a bound value into a font weight: an empty string, or one fixed string fetched through
 * jF2CPSJuwa, shows as normal weight, and everything else shows as bold.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Globalization;

namespace Utils.Controls
{
    public class FontWeightConverter : IValueConverter
    {
        public object Convert(object value, System.Type TargetType, object parameter, CultureInfo culture)
        {
            if (value is string)
            {
                if ((string)value == "" || (string)value == qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(23898))
                {
                    return FontWeights.Normal;
                }
            }

            // Null, non-string values and every other string all fall through to bold.
            return FontWeights.Bold;
        }

        public object ConvertBack(object value, System.Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
