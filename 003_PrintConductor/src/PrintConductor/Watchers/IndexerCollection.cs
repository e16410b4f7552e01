/*
 * A WPF binding converter that prefixes the bound value with a slash and hands edited values back
 * unchanged.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace PrintConductor.Watchers
{
    public class IndexerCollection : IValueConverter
    {
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        object System.Windows.Data.IValueConverter.Convert(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The as applies to the whole concatenation, which is always a string: value "abc"
            // gives "/abc", and a null value gives "/".
            return "/" + value as string;
        }
        [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        object System.Windows.Data.IValueConverter.ConvertBack(object value, System.Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return value;
        }

        static IndexerCollection()
        {
            PrintConductor.Licensing.StubCandidateLicense.ViewStrategy();
        }
    }
}
