/*
 * Value converter that returns null for both Convert and ConvertBack, whatever the input. Before
 * the type is first used, its static constructor calls TestThreadConsumer.ConnectImporter once.
 */
using System;
using System.Windows.Data;
using PrintConductor.Strategies;

namespace Utils.Common
{
    public class SetterThread : IValueConverter
    {
        static SetterThread()
        {
            Utils.Consumers.TestThreadConsumer.ConnectImporter();
        }

        public object? Convert(object value, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }

        public object? ConvertBack(object ident, Type result, object pool, System.Globalization.CultureInfo selection2)
        {
            return null;
        }
    }
}
