/*
 * A WPF value converter whose Convert and ConvertBack return null whatever value, target type,
 * parameter or culture they receive. A one-way binding through it shows null, and in a two-way
 * binding null is what gets written back to the source.
 */
using System;
using System.CodeDom.Compiler;
using System.Dynamic;
using System.Runtime.ConstrainedExecution;
using System.Text;
using System.Windows;
using System.Windows.Data;
using PrintConductor.Converters;
using PrintConductor.Factories;
using PrintConductor.Pages;
using Utils.IO.File_Formats.Ex_CSV;
using Microsoft.Win32;
using System.Runtime.CompilerServices;
using PrintConductor.Serialization;
using PrintConductor.Structs;

namespace PrintConductor.Strategies
{
    public class RepositoryClient : IValueConverter
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.Convert(object info, Type reg, object dic, System.Globalization.CultureInfo token2)
        {
            return null;
        }
        [MethodImpl(MethodImplOptions.NoInlining)]
        object IValueConverter.ConvertBack(object v, Type attr, object role, System.Globalization.CultureInfo task2)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public RepositoryClient()
        {
        }

        /// <summary>
        /// Runs once, before the first instance or static access, so the InterruptError call always
        /// comes before either conversion method.
        /// </summary>
        static RepositoryClient()
        {
            BroadcasterStruct.InterruptError();
        }
    }
}
