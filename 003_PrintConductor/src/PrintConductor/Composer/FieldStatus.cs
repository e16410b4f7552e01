/*
 * Acts as a WPF value converter that bindings reach through IValueConverter. Both directions
 * return null for every input, and the static constructor runs the shared watcher setup once.
 */
using System;
using System.Windows.Data;

namespace PrintConductor.Composer
{

    public class FieldStatus : IValueConverter
    {
        /// <summary>
        /// Explicit implementation, so it is reachable only through an IValueConverter reference,
        /// as a Binding uses it. By the interface's order, def is the source value, counter the
        /// target type, res the converter parameter and task2 the culture.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        object IValueConverter.Convert(object def, System.Type counter, object res, System.Globalization.CultureInfo task2)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        object IValueConverter.ConvertBack(object value, System.Type cont, object state, System.Globalization.CultureInfo info2)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public FieldStatus()
        {
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        static FieldStatus()
        {
            PrintConductor.Common.RepositoryConfiguration.PrepareWatcher();
            PrintConductor.Common.RepositoryConfiguration.DeleteWatcher();
        }
    }
}
