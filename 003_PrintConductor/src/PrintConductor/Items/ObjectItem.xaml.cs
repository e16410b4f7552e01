/*
 * Converts a ListViewItem for WPF binding: when its Content is a VisitorWrapper and the converter
 * parameter is a boxed int, it returns that wrapper's PostSingleton result for the int; any other
 * input yields DependencyProperty.UnsetValue.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Globalization;
using PrintConductor.Common;
namespace PrintConductor.Items
{
    public class ObjectItem : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            ListViewItem item = value as ListViewItem;
            if (item != null)
            {
                VisitorWrapper record = item.Content as VisitorWrapper;
                if (record != null)
                {
                    // A parameter written as plain text in XAML arrives as a string, not an int,
                    // and falls through.
                    if (parameter is int)
                    {
                        int ParamRegister = (int)parameter;
                        return record.PostSingleton(ParamRegister);
                    }
                }
            }
            return DependencyProperty.UnsetValue;
        }

        public object ConvertBack(object value, Type TargetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
