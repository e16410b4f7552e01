/*
 * Provides a font-picker drop-down control and the WPF value converters that turn its font
 * settings into display values: a one-line summary string, a FontWeight, a FontStyle, an underline
 * decoration, a double size and a Color from a brush. The control holds family, size, bold,
 * italic, underline and text colour as dependency properties. Popup_Opened snapshots these values
 * into the tmp fields, and Popup_Closed writes the snapshot back unless the OK button set
 * cancelOnButtonPush first, so edits made in the drop-down persist only through OK.
 * OnApplyTemplate copies three brush properties into Resources under ComboBox style keys.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Data;

namespace Utils.Controls
{
    public class FontPickerConverter : IMultiValueConverter
    {
        #region IMultiValueConverter Members

        public object Convert(object[] values, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Expects exactly five bound values in the order family, size, bold, italic,
            // underline; any other count returns UnsetValue so the binding falls back to its
            // FallbackValue or default.
            if (values.Length == 5)
            {
                // String concatenation turns a null family or size into empty text rather than
                // throwing. For example, ("Meiryo UI", 12, true, false, true) yields "Meiryo UI;
                // 12; Bold; Underline".
                string str = values[0] + "; " + values[1];
                // A flag that is not a boxed bool, such as null or UnsetValue, is treated as false
                // and adds nothing.
                if (values[2] is bool && (bool)values[2])
                {
                    str += "; Bold";
                }
                if (values[3] is bool && (bool)values[3])
                {
                    str += "; Italic";
                }
                if (values[4] is bool && (bool)values[4])
                {
                    str += "; Underline";
                }
                return str;
            }
            else
            {
                return DependencyProperty.UnsetValue;
            }
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            // All of these converters are one-way; a TwoWay binding that writes back through them
            // throws here.
            throw new NotSupportedException();
        }

        #endregion
    }

    public class BoldValueConverter : IValueConverter
    {
        public object Convert(object value, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // The value must be a boxed bool, because the direct cast throws on null or on any
            // other type.
            return ((bool)value ? FontWeights.Bold : FontWeights.Normal);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    public class SizeValueConverter : IValueConverter
    {
        public object Convert(object value, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Only a string input is parsed, so a numeric value such as the control's int Size
            // returns UnsetValue. For example, "10.5" gives 10.5 while "abc" gives UnsetValue. The
            // culture argument is not used.
            var str = value as string;
            if (str != null)
            {
                double v;
                if (double.TryParse(str, out v))
                {
                    return v;
                }
                else
                {
                    return DependencyProperty.UnsetValue;
                }
            }
            else
            {
                return DependencyProperty.UnsetValue;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    public class ItalicValueConverter : IValueConverter
    {
        public object Convert(object value, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return ((bool)value ? FontStyles.Italic : FontStyles.Normal);
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    public class UnderlineValueConverter : IValueConverter
    {
        public object Convert(object value, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // A false value returns UnsetValue rather than null, so the target keeps its fallback
            // or default decorations.
            if (!(bool)value)
            {
                return DependencyProperty.UnsetValue;
            }
            else
            {
                return TextDecorations.Underline;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    public class Brush2ColorConverter : IValueConverter
    {
        public object Convert(object value, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            SolidColorBrush scb;
            // Only a SolidColorBrush has a single Color; gradient and other brushes, or null, give
            // UnsetValue.
            if ((scb = value as SolidColorBrush) != null)
            {
                return scb.Color;
            }
            else
            {
                return DependencyProperty.UnsetValue;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    /// <summary>
    /// FontPickerComboBox.xaml の相互作用ロジック
    /// </summary>
    public partial class FontPickerComboBox : UserControl, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Popup_Closed passes an empty name, which WPF bindings read as "every property changed".
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Each font setting is a dependency property so that it can be bound; the metadata
        /// supplies the values used until something sets them.
        /// </summary>
        public static readonly DependencyProperty FamilyProperty = DependencyProperty.Register("Family", typeof(string), typeof(FontPickerComboBox), new UIPropertyMetadata("Meiryo UI"));

        public string Family
        {
            set { SetValue(FamilyProperty, value); }
            get { return (string)GetValue(FamilyProperty); }
        }

        /// <summary>
        /// Size is an int, so SizeValueConverter, which needs a string, cannot convert it directly.
        /// </summary>
        public static readonly DependencyProperty SizeProperty = DependencyProperty.Register("Size", typeof(int), typeof(FontPickerComboBox), new UIPropertyMetadata(12));

        public int Size
        {
            set { SetValue(SizeProperty, value); }
            get { return (int)GetValue(SizeProperty); }
        }

        public static readonly DependencyProperty BoldProperty = DependencyProperty.Register("Bold", typeof(bool), typeof(FontPickerComboBox), new UIPropertyMetadata(false));

        public bool Bold
        {
            set { SetValue(BoldProperty, value); }
            get { return (bool)GetValue(BoldProperty); }
        }

        public static readonly DependencyProperty ItalicProperty = DependencyProperty.Register("Italic", typeof(bool), typeof(FontPickerComboBox), new UIPropertyMetadata(false));

        public bool Italic
        {
            set { SetValue(ItalicProperty, value); }
            get { return (bool)GetValue(ItalicProperty); }
        }

        public static readonly DependencyProperty UnderlineProperty = DependencyProperty.Register("Underline", typeof(bool), typeof(FontPickerComboBox), new UIPropertyMetadata(false));

        public bool Underline
        {
            set { SetValue(UnderlineProperty, value); }
            get { return (bool)GetValue(UnderlineProperty); }
        }

        public static readonly DependencyProperty TextColorProperty = DependencyProperty.Register("TextColor", typeof(SolidColorBrush), typeof(FontPickerComboBox), new UIPropertyMetadata(new SolidColorBrush(Func.ToColor(0xff000000))));
        public SolidColorBrush TextColor
        {
            set { SetValue(TextColorProperty, value); }
            get { return (SolidColorBrush)GetValue(TextColorProperty); }
        }

        /// <summary>
        /// Configured in the Loaded handler with the combo box and the names "PART_Popup1" and
        /// "grid".
        /// </summary>
        ComboBoxPickerHelper helper = new ComboBoxPickerHelper();

        void FontPickerComboBox_Loaded(object sender, RoutedEventArgs e)
        {
            helper.Setup(FontPickerCombo, "PART_Popup1", "grid");
        }

        public FontPickerComboBox()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The brushes are copied into Resources only when the template is applied, so a later
        /// change to these properties does not reach the resources until the template is applied
        /// again.
        /// </summary>
        public override void OnApplyTemplate()
        {
            Resources["ComboBox.Static.Border"] = ComboBox_Static_Border;
            Resources["ComboBox.Static.Background"] = ComboBox_Static_Background;
            Resources["ComboBox.Static.Glyph"] = ComboBox_Static_Glyph;
        }

        /// <summary>
        /// This property and the two after it back the "ComboBox.Static.*" resource entries set in
        /// OnApplyTemplate.
        /// </summary>
        public static readonly DependencyProperty ComboBox_Static_BorderProperty =
            DependencyProperty.Register("ComboBox_Static_Border", typeof(SolidColorBrush), typeof(FontPickerComboBox), new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xffacacac))));

        public SolidColorBrush ComboBox_Static_Border
        {
            get { return (SolidColorBrush)GetValue(ComboBox_Static_BorderProperty); }
            set { SetValue(ComboBox_Static_BorderProperty, value); }
        }

        public static readonly DependencyProperty ComboBox_Static_GlyphProperty =
            DependencyProperty.Register("ComboBox_Static_Glyph", typeof(SolidColorBrush), typeof(FontPickerComboBox), new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xff606060))));

        public SolidColorBrush ComboBox_Static_Glyph
        {
            get { return (SolidColorBrush)GetValue(ComboBox_Static_GlyphProperty); }
            set { SetValue(ComboBox_Static_GlyphProperty, value); }
        }

        public static readonly DependencyProperty ComboBox_Static_BackgroundProperty =
            DependencyProperty.Register("ComboBox_Static_Background", typeof(LinearGradientBrush), typeof(FontPickerComboBox), new PropertyMetadata(new LinearGradientBrush(Func.ToColor(0xfff0f0f0), Func.ToColor(0xffe5e5e5), new Point(0, 1), new Point(0, 0))));

        public LinearGradientBrush ComboBox_Static_Background
        {
            get { return (LinearGradientBrush)GetValue(ComboBox_Static_BackgroundProperty); }
            set { SetValue(ComboBox_Static_BackgroundProperty, value); }
        }

        /// <summary>
        /// These fields hold the values from the moment the drop-down opened, so that closing
        /// without OK can roll back.
        /// </summary>
        string tmpFamily;
        int tmpSize;
        bool tmpBold;
        bool tmpItalic;
        bool tmpUnderline;
        SolidColorBrush tmpTextColor;

        /// <summary>
        /// Clears the OK flag left from the previous opening, so every opening starts in rollback
        /// mode, then takes the snapshot.
        /// </summary>
        void Popup_Opened(object sender, EventArgs e)
        {
            cancelOnButtonPush = false;
            tmpFamily = Family;
            tmpSize = Size;
            tmpBold = Bold;
            tmpItalic = Italic;
            tmpUnderline = Underline;
            tmpTextColor = TextColor;
        }

        /// <summary>
        /// Set to true only by the OK button; it is read when the popup closes to choose between
        /// keeping and rolling back.
        /// </summary>
        bool cancelOnButtonPush = false;
        void Popup_Closed(object sender, EventArgs e)
        {
            // Rollback path: for example, if Bold was false on open and was checked in the
            // drop-down, closing through Cancel or by clicking away sets Bold back to false.
            if (!cancelOnButtonPush)
            {
                Family = tmpFamily;
                Size = tmpSize;
                Bold = tmpBold;
                Italic = tmpItalic;
                Underline = tmpUnderline;
                // TextColor is restored by reference; the snapshot keeps the brush object, not its
                // colour.
                TextColor = tmpTextColor;
                // Raised after every restore so that anything bound through INotifyPropertyChanged
                // re-reads all the values at once.
                OnPropertyChanged("");
            }
        }

        private void FontPickerOk_Button_Click(object sender, RoutedEventArgs e)
        {
            // The flag has to be set before the drop-down closes, since Popup_Closed reads it to
            // decide whether to keep the edits.
            cancelOnButtonPush = true;
            FontPickerCombo.IsDropDownOpen = false;
        }

        private void FontPickerCancel_Button_Click(object sender, RoutedEventArgs e)
        {
            // Leaves cancelOnButtonPush false, as Popup_Opened reset it, so Popup_Closed restores
            // the snapshot; any other way of closing behaves the same.
            FontPickerCombo.IsDropDownOpen = false;
        }
    }
}
