/*
 * Turns a bound editor control into an adapter that the find-and-replace code can work with.
 * Convert wraps a TextBox in a TextBoxAdapter and a RichTextBox in a RichTextBoxAdapter, and
 * returns null for any other value, including null. The binding is one-way, because ConvertBack
 * throws.
 */
using System;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Data;

namespace FindReplace {
    public class IEditorConverter : IValueConverter {

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        object IValueConverter.Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {

            if (value is TextBox)
                return new TextBoxAdapter(value as TextBox);

            // RichTextBox does not derive from TextBox, so the order of these two checks doesn't
            // change which adapter is picked.
            if (value is RichTextBox)
                return new RichTextBoxAdapter(value as RichTextBox);

            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        object IValueConverter.ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            throw new NotImplementedException();
        }
    }
}
