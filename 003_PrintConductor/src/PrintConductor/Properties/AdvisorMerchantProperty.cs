/*
 * A WPF value converter whose Convert and ConvertBack both return null for every input, so any
 * binding using it shows null and, in a two-way binding, writes null back.
 */
using System;
using System.Windows.Data;
using Microsoft.Win32;
using PrintConductor.Database;
using PrintConductor.Factories;
using PrintConductor.Items;
using System.Runtime.CompilerServices;
using PrintConductor.Serialization;

namespace PrintConductor.Properties
{
    public class AdvisorMerchantProperty : IValueConverter
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.Convert(object i, Type vis, object rule, System.Globalization.CultureInfo cust2)
        {
            return null;
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.ConvertBack(object last, Type visitor, object c, System.Globalization.CultureInfo v2)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public AdvisorMerchantProperty()
        {
        }

        /// <summary>
        /// Runs once before the first use of the type, so InterruptError precedes every conversion.
        /// </summary>
        static AdvisorMerchantProperty()
        {
            BroadcasterStruct.InterruptError();
        }
    }
}
