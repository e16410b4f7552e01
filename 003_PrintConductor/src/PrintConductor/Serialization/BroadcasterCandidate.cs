/*
 * A WPF IValueConverter that maps every source value to null in Convert and every target value to
 * null in ConvertBack. It ignores the target type, parameter and culture.
 */
using System;
using System.Windows.Data;
using System.Globalization;
using PrintConductor.Times;
using PrintConductor.Stubs;
using PrintConductor.Licensing;

namespace PrintConductor.Serialization
{
    public class BroadcasterCandidate : IValueConverter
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
        public BroadcasterCandidate()
        {
        }

        /// <summary>
        /// The runtime runs this type initializer once, before the first instance is created, and
        /// it invokes StubCandidateLicense.ViewStrategy.
        /// </summary>
        static BroadcasterCandidate()
        {
            StubCandidateLicense.ViewStrategy();
        }
    }
}
