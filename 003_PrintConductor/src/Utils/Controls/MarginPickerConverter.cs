/*
 * Joins four bound strings in order, with the same fixed separator from jF2CPSJuwa between each
 * pair, e.g. texts a, b, c, d become a, sep, b, sep, c, sep, d run together.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Globalization;

namespace Utils.Controls
{
    public class MarginPickerConverter : IMultiValueConverter
    {
        public object Convert(object[] values, System.Type TargetType, object parameter, CultureInfo culture)
        {
            if (values.Length == 4)
            {
                if (values[0] is string && values[1] is string && values[2] is string && values[3] is string)
                {
                    return ((string)values[0]) + qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(49434) + ((string)values[1]) + qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(49434) + ((string)values[2]) + qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(49434) + ((string)values[3]);
                }
            }

            // Any other count of values, or any non-string such as null, returns UnsetValue, so
            // the binding uses its fallback value or the target's default.
            return DependencyProperty.UnsetValue;
        }

        public object[] ConvertBack(object value, System.Type[] targetTypes, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }

    }
}
