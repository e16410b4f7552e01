/*
 * Binding converter that unboxes the value as an int and returns it. ConvertBack casts the value
 * to InvocationBase, and either cast throws on a mismatched type.
 */
using System;
using System.Text;
using System.Windows.Data;
using ValModel;

namespace PrintConductor.Messages
{
    public class WatcherContainerMessage : IValueConverter
    {

        object IValueConverter.Convert(object v, Type caller, object state, System.Globalization.CultureInfo info2)
        {
            int val = (int)v;

            return val;
        }
        object IValueConverter.ConvertBack(object var1, Type cfg, object helper, System.Globalization.CultureInfo item2)
        {
            return (InvocationBase)var1;
        }
    }
}
