/*
 * WPF value converter that returns null in both directions, whatever value, type, parameter or
 * culture it is given. Its static constructor calls TestThreadConsumer.ConnectImporter once,
 * before the type is first used.
 */
using System;
using System.Windows.Data;
using PrintConductor.Strategies;
using System.Globalization;

namespace PrintConductor.Configurations
{
    public class ListenerThread : IValueConverter
    {
        static ListenerThread()
        {
            Utils.Consumers.TestThreadConsumer.ConnectImporter();
        }

        public object? Convert(object value, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }

        public object ConvertBack(object key, Type attr, object template, System.Globalization.CultureInfo def2)
        {
            return null;
        }
    }
}
