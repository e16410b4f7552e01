/*
 * Converts a bound text control into the matching editing adapter: a TextBox becomes a
 * ClientImporter and a RichTextBox becomes a QueueMethodClass, both DispatcherImporter
 * implementations. Any other value, including null, yields null.
 */
using PrintConductor.Schemes;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Markup;

namespace PrintConductor.Items
{
    public class BridgeItem : IValueConverter
    {
        object System.Windows.Data.IValueConverter.Convert(object setup, Type selection, object consumer, CultureInfo col2)
        {
            if (setup is TextBox)
                return new PrintConductor.Records.ClientImporter(setup as TextBox);
            else if (setup is RichTextBox)
                return new Classes.QueueMethodClass(setup as RichTextBox);
            else
                return null;
        }

        /// <summary>
        /// The adapter cannot be turned back into a control, so bindings using this converter must
        /// be one-way.
        /// </summary>
        object System.Windows.Data.IValueConverter.ConvertBack(object info, Type map, object pool, CultureInfo first2)
        {
            throw new NotSupportedException();
        }
    }
}
