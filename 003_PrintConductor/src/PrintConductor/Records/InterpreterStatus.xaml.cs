/*
 * Converts a ListViewItem for WPF binding: when its Content is a VisitorWrapper and the converter
 * parameter is a boxed int, it returns StartSingleton for that int, otherwise
 * DependencyProperty.UnsetValue.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Globalization;
using PrintConductor.Common;
namespace PrintConductor.Records
{
    public class InterpreterStatusRecord : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            ListViewItem item = value as ListViewItem;
            if (item != null)
            {
                VisitorWrapper record = item.Content as VisitorWrapper;
                if (record != null)
                {
                    if (parameter is int)
                    {
                        int ParamRegister = (int)parameter;
                        return record.StartSingleton(ParamRegister);
                    }
                }
            }
            // UnsetValue makes the binding use its FallbackValue or the target property's default.
            return DependencyProperty.UnsetValue;
        }

        /// <summary>
        /// Throws, so only one-way bindings can use this converter.
        /// </summary>
        public object ConvertBack(object value, Type TargetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
