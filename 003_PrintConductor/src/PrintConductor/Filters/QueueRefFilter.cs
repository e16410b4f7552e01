/*
 * Converts nothing: Convert and ConvertBack return null for every value, target type, parameter
 * and culture, so a binding that uses this converter gets null in both directions.
 */
using System;
using System.Windows.Data;
using System.Runtime.CompilerServices;
using PrintConductor.Serialization;

namespace PrintConductor.Filters
{
    public class QueueRefFilter : IValueConverter
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.Convert(object spec, Type reg, object template, System.Globalization.CultureInfo info2)
        {
            return null;
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.ConvertBack(object init, Type pred, object filter, System.Globalization.CultureInfo ord2)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public QueueRefFilter()
        {
        }

        /// <summary>
        /// Runs once, before the first instance is created or any static member is used, so the
        /// BroadcasterStruct.InterruptError call always comes before either converter method runs.
        /// </summary>
        static QueueRefFilter()
        {
            BroadcasterStruct.InterruptError();
        }
    }
}
