/*
 * WPF value converter that turns a boxed bool into the integer 1 for true and 0 for false;
 * converting back is not supported.
 */
using System;
using System.Text;
using System.Windows.Data;

namespace PrintConductor.Classes
{
    public class TaskMethodClass : IValueConverter
    {
        object IValueConverter.Convert(object config, Type connection, object state, System.Globalization.CultureInfo ord2)
        {
            // The unboxing cast throws for null or for any value that is not a bool.
            if ((bool)config) return 1;
            else return 0;


        }
        object IValueConverter.ConvertBack(object config, Type map, object pool, System.Globalization.CultureInfo counter2)
        {
            throw new NotSupportedException();
        }
    }

}
