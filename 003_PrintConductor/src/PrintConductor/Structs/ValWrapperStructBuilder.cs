/*
 * WPF value converter that unboxes a bound value to int and casts it back to
 * Serialization.ParamStrategySerializer.ToolStripItemDisplayStyle.
 */
using System;
using System.Text;
using System.Windows.Data;

namespace PrintConductor.Structs
{
   public class ValWrapperStructBuilder : IValueConverter
    {
        object IValueConverter.Convert(object info, Type second, object util, System.Globalization.CultureInfo t2)
        {
            // Unboxing throws for null or for a boxed type other than int or an int-based enum.
            return (int)info;

        }
        object IValueConverter.ConvertBack(object instance, Type pol, object field, System.Globalization.CultureInfo selection2)
        {
            return (Serialization.ParamStrategySerializer.ToolStripItemDisplayStyle)instance;

        }
       
    }
}
