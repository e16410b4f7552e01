using System;
using System.Text;
using System.Windows.Data;

namespace PrintConductor.Common
{
    public class ConfigModel : IValueConverter
    {
        object IValueConverter.Convert(object config, Type cont, object temp, System.Globalization.CultureInfo t2)
        {
            // Maps true to 1 and false to 0. A null or non-bool value throws on the cast.
            if ((bool)config)
                return 1; return 0;         
        }
        object IValueConverter.ConvertBack(object init, Type second, object consumer, System.Globalization.CultureInfo pred2)
        {
            throw new NotSupportedException(); 
        }
    }
}
