/*
 * A one-way converter that matches the same row and parameter shapes as the ResolveException
 * converter. It returns the row's InsertException result for the integer parameter, and any other
 * input gives UnsetValue.
 */
using PrintConductor.Visitors;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace PrintConductor.Messages {
    public class TestsMessage : IValueConverter {
        public object Convert(object value, Type TargetType, object parameter, CultureInfo culture) {
            // The value is matched as the ListViewItem itself, not as its content. The binding
            // source must therefore be the item container.
            if (value is ListViewItem v && v.Content is AccountContainer cont && parameter is int id) {
                return cont.InsertException(id);
            }
            return DependencyProperty.UnsetValue;
        }

        public object ConvertBack(object init, Type cust, object helper, CultureInfo cfg2) {
            throw new NotImplementedException();
        }
    }
}
