/*
 * A WPF IValueConverter whose Convert and ConvertBack return null for any input, so a binding
 * using it gets null in both directions.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using Utils.Records;

namespace PrintConductor.Authentication
{
    public class StructVisitor : IValueConverter
    {
        static StructVisitor()
        {
            IssuerHelperRecord.RunProperty();
        }

        public object Convert(object value, Type TargetType, object parameter, CultureInfo culture)
        {
            return null;
        }

        public object ConvertBack(object asset, Type ord, object serv, CultureInfo map2)
        {
            return null;
        }
    }
}
