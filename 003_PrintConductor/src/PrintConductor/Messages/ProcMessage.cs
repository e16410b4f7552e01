/*
 * A one-way WPF value converter. It takes a list row that holds an AccountContainer and returns
 * that container's ResolveException result for the integer passed as the converter parameter.
 */
using PrintConductor.Visitors;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;


namespace PrintConductor.Messages {
    public class ProcMessage : IValueConverter {
        public object Convert(object value, Type TargetType, object parameter, CultureInfo culture) {
            // All three patterns must match. The parameter must be a boxed int, so a plain string
            // ConverterParameter such as "3" falls through to UnsetValue.
            if (value is ListViewItem v && v.Content is AccountContainer cont && parameter is int id) {
                return cont.ResolveException(id);
            }
            // UnsetValue makes the binding use its FallbackValue, or the target's default, in
            // place of a converted value.
            return DependencyProperty.UnsetValue;
        }

        public object ConvertBack(object v, Type b, object third, CultureInfo visitor2) {
            throw new NotImplementedException();
        }
    }
}
