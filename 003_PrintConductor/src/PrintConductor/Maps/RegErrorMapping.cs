/*
 * A WPF value converter whose Convert and ConvertBack both return null for any value, target type,
 * parameter and culture, so a binding that uses it gets null in either direction.
 */
using System;
using System.Windows.Data;
using System.Globalization;
using PrintConductor.Times;
using PrintConductor.Stubs;
using PrintConductor.Licensing;

namespace PrintConductor.Maps
{
    public class RegErrorMapping : IValueConverter
    {
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public object Convert(object value, Type TargetType, object parameter, CultureInfo culture)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public RegErrorMapping()
        {
        }

        /// <summary>
        /// Runs once, before the first RegErrorMapping is created, and calls
        /// StubCandidateLicense.ViewStrategy.
        /// </summary>
        static RegErrorMapping()
        {
            StubCandidateLicense.ViewStrategy();
        }
    }
}
