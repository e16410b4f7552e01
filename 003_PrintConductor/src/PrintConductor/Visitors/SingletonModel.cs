/*
 * Binding converter that turns a TextBox or a RichTextBox into a new object built from that
 * control. It returns null for any other value; converting back throws NotSupportedException.
 */
using System;
using System.Text;
using System.Windows.Data;
using System.Windows.Controls;

namespace PrintConductor.Visitors
{   
    public class SingletonModel : IValueConverter
    {
        object IValueConverter.Convert(object setup, Type token, object rule, System.Globalization.CultureInfo reference2)
        {
            // The is test fails for null, so a null binding value falls through to return null.
            if (setup is TextBox)
            {
                return new Consumers.PredicateComparatorConsumer(setup as TextBox);         
            }
            if (setup is RichTextBox)
            {
                return new Messages.ModelContainerMessage(setup as RichTextBox); 
            }
            return null;
        }



        object IValueConverter.ConvertBack(object first, Type second, object consumer, System.Globalization.CultureInfo visitor2)
        {
            throw new NotSupportedException();
        }
    }
}
