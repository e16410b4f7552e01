/*
 * WPF binding converter that turns true into 1 and false into 0; converting back is not supported
 * and throws NotSupportedException.
 */
using System;
using System.Text;
using System.Windows.Data;

namespace PrintConductor.Common
{
    public class BoolToIntConverter : IValueConverter
    {
        object IValueConverter.Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The unboxing cast throws when value is null or not a bool.
            if ((bool)value)
                return 1; return 0;         
        }
        object IValueConverter.ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException(); 
        }
    }
}
