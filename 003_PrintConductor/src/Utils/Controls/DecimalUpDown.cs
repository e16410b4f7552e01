/*
 * Provides a numeric spin box for decimal values, with an editable text box and up and down repeat
 * buttons taken from the control template. OnApplyTemplate wires the template parts; clicks, arrow
 * and page keys, and the mouse wheel all go through IncrementValue and DecrementValue. Each change
 * to Value, Minimum or Maximum runs ValueChanged, which keeps Value within range and raises
 * PropertyChanged for all properties, so the computed button states and brushes refresh. Clipping
 * starts only after the template is applied.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.ComponentModel;

namespace Utils.Controls
{
    public class DecimalUpDown : Control, INotifyPropertyChanged
    {
        static DecimalUpDown()
        {
            // The template with the parts named below is the default style in Themes/Generic.xaml.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(DecimalUpDown), new FrameworkPropertyMetadata(typeof(DecimalUpDown)));
        }

        private TextBox Text_txt;
        /// <summary>
        /// Stays false until OnApplyTemplate finishes, so values set from XAML in any order are not
        /// clipped against a bound that has not been set yet.
        /// </summary>
        private bool inited;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public TextAlignment TextAlignment
        {
            get { return (TextAlignment)GetValue(TextAlignmentProperty); }
            set { SetValue(TextAlignmentProperty, value); }
        }

        public string FormatString
        {
            get { return (string)GetValue(FormatStringProperty); }
            set { SetValue(FormatStringProperty, value); }
        }

        public bool ClipValueToMinMax
        {
            get { return (bool)GetValue(ClipValueToMinMaxProperty); }
            set { SetValue(ClipValueToMinMaxProperty, value); }
        }

        public decimal Maximum
        {
            get { return (decimal)GetValue(MaximumProperty); }
            set { SetValue(MaximumProperty, value); }
        }

        public decimal Minimum
        {
            get { return (decimal)GetValue(MinimumProperty); }
            set { SetValue(MinimumProperty, value); }
        }

        /// <summary>
        /// The setter uses SetCurrentValue, so stepping from the buttons or keys keeps any binding
        /// placed on Value.
        /// </summary>
        public decimal Value
        {
            get { return (decimal)GetValue(ValueProperty); }
            set { SetCurrentValue(ValueProperty, value); }
        }

        private static void ValueChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            DecimalUpDown decimalUpDown;
            // Shared callback for Value, Minimum and Maximum, so changing a bound also brings
            // Value back into range.
            if ((decimalUpDown = obj as DecimalUpDown) != null && e.NewValue is decimal)
            {
                decimalUpDown.ClipValueAccordingToMinMax();
                // An empty property name tells listeners that every property may have changed,
                // which refreshes the computed IsUpBtnEnabled, IsDownBtnEnabled and fill brushes.
                decimalUpDown.OnPropertyChanged("");
            }
        }

        private void ClipValueAccordingToMinMax()
        {
            if (!inited)
                return;

            // When ClipValueToMinMax is false, the value wraps to the opposite bound: with Minimum
            // 0 and Maximum 10, a value of 12 becomes 0. When it is true, 12 becomes 10. Each
            // assignment re-enters ValueChanged, and that second pass finds the value in range.
            if (Value > Maximum)
                Value = ClipValueToMinMax ? Maximum : Minimum;
            else if (Value < Minimum)
                Value = ClipValueToMinMax ? Minimum : Maximum;
        }

        public decimal Step
        {
            get { return (decimal)GetValue(StepProperty); }
            set { SetValue(StepProperty, value); }
        }

        public bool EnableMouseWheel
        {
            get { return (bool)GetValue(EnableMouseWheelProperty); }
            set { SetValue(EnableMouseWheelProperty, value); }
        }

        /// <summary>
        /// Greys out the up arrow only when clipping is on and Value already sits at Maximum. In
        /// wrapping mode both buttons stay enabled.
        /// </summary>
        public bool IsUpBtnEnabled
        {
            get
            {
                return !ClipValueToMinMax || Value != Maximum;
            }
        }

        public bool IsDownBtnEnabled
        {
            get
            {
                return !ClipValueToMinMax || Value != Minimum;
            }
        }

        public SolidColorBrush UpBtnPathFill
        {
            get
            {
                return IsUpBtnEnabled ? Brushes.Black : Brushes.DarkGray;
            }
        }

        public SolidColorBrush DownBtnPathFill
        {
            get
            {
                return IsDownBtnEnabled ? Brushes.Black : Brushes.DarkGray;
            }
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            // The template must name its parts up_btn, down_btn and text_txt.
            var upBtn = Template.FindName("up_btn", this) as RepeatButton;
            var downBtn = Template.FindName("down_btn", this) as RepeatButton;
            upBtn.Click += upBtn_Click;
            downBtn.Click += downBtn_Click;

            Text_txt = Template.FindName("text_txt", this) as TextBox;
            // FindAncestor at level 1 resolves to this control from inside its template. The
            // converter reads FormatString from the same instance.
            Text_txt.SetBinding(TextBox.TextProperty, new Binding("Value")
            {
                RelativeSource = new RelativeSource(RelativeSourceMode.FindAncestor, typeof(DecimalUpDown), 1),
                Converter = new FormatStringConverter(this)
            });

            // Read once when the template is applied; changing EnableMouseWheel later does not add
            // or remove the handler.
            if (EnableMouseWheel)
                Text_txt.PreviewMouseWheel += textbox_PreviewMouseWheel;

            Text_txt.PreviewKeyDown += Text_txt_PreviewKeyDown;

            // Set last, so clipping only begins once the parts are wired.
            inited = true;
        }

        private void upBtn_Click(object sender, RoutedEventArgs e)
        {
            var focusedWpfElement = sender as RepeatButton;
            // When the button cannot take focus, the text box keeps focus and its edited text may
            // not have reached Value yet, so the text is parsed first and stepping starts from
            // what the user typed.
            if (focusedWpfElement != null && !focusedWpfElement.Focusable)
                Value = GetNumericFromText(Text_txt.Text, Value);
            IncrementValue();
        }

        private void downBtn_Click(object sender, RoutedEventArgs e)
        {
            var focusedWpfElement = sender as RepeatButton;
            if (focusedWpfElement != null && !focusedWpfElement.Focusable)
                Value = GetNumericFromText(Text_txt.Text, Value);
            DecrementValue();
        }

        private void textbox_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            // A delta of zero counts as a downward turn.
            if (e.Delta > 0)
                IncrementValue();
            else
                DecrementValue();
        }

        #region TextBox stuff

        private void Text_txt_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            e.Handled = false;

            if (e.Key == Key.Up)
            {
                IncrementValue();
                e.Handled = true;
                return;
            }
            if (e.Key == Key.Down)
            {
                DecrementValue();
                e.Handled = true;
                return;
            }

            if (e.Key == Key.PageUp)
            {
                // Each of the four steps checks the bounds again. With Step 1, Value 8 and Maximum
                // 10 under clipping, the steps give 9 and then 10, and the last two do nothing.
                for (int i = 0; i < 4; i++)
                    IncrementValue();

                e.Handled = true;
                return;
            }
            if (e.Key == Key.PageDown)
            {
                for (int i = 0; i < 4; i++)
                    DecrementValue();

                e.Handled = true;
                return;
            }
        }

        private void IncrementValue()
        {
            // The check is done before adding the step, so Value can overshoot. For example, 9.5 +
            // 1 gives 10.5, which ValueChanged then clips to 10, or wraps to Minimum when clipping
            // is off.
            if (Value < Maximum || !ClipValueToMinMax)
                Value += Step;
        }

        private void DecrementValue()
        {
            if (Value > Minimum || !ClipValueToMinMax)
                Value -= Step;
        }

        #endregion

        private decimal GetNumericFromText(string text, decimal initValue)
        {
            // Takes the first space-separated token that parses as a decimal in the current
            // culture, so "12.5 mm" yields 12.5. If no token parses, the previous value is kept.
            foreach (var str in text.ToString().Split(' '))
            {
                decimal num;
                if (decimal.TryParse(str, out num))
                    return num;
            }
            return initValue;
        }

        #region dependency properties

        public static readonly DependencyProperty TextAlignmentProperty =
            DependencyProperty.Register("TextAlignment", typeof(TextAlignment), typeof(DecimalUpDown),
            new UIPropertyMetadata(TextAlignment.Right));

        public static readonly DependencyProperty FormatStringProperty =
            DependencyProperty.Register("FormatString", typeof(string), typeof(DecimalUpDown),
            new UIPropertyMetadata(string.Empty));

        public static readonly DependencyProperty ClipValueToMinMaxProperty =
            DependencyProperty.Register("ClipValueToMinMax", typeof(bool), typeof(DecimalUpDown),
            new UIPropertyMetadata(true));

        public static readonly DependencyProperty MaximumProperty =
            DependencyProperty.Register("Maximum", typeof(decimal), typeof(DecimalUpDown),
            new UIPropertyMetadata(decimal.MaxValue, new PropertyChangedCallback(ValueChanged)));

        public static readonly DependencyProperty MinimumProperty =
            DependencyProperty.Register("Minimum", typeof(decimal), typeof(DecimalUpDown),
            new UIPropertyMetadata(decimal.MinValue, new PropertyChangedCallback(ValueChanged)));

        public static readonly DependencyProperty ValueProperty =
            DependencyProperty.Register("Value", typeof(decimal), typeof(DecimalUpDown),
            new UIPropertyMetadata(decimal.Zero, new PropertyChangedCallback(ValueChanged)));

        public static readonly DependencyProperty StepProperty =
            DependencyProperty.Register("Step", typeof(decimal), typeof(DecimalUpDown),
            new UIPropertyMetadata(decimal.One));

        public static readonly DependencyProperty EnableMouseWheelProperty =
            DependencyProperty.Register("EnableMouseWheel", typeof(bool), typeof(DecimalUpDown),
            new UIPropertyMetadata(true));

        #endregion

        #region converters

        public class FormatStringConverter : IValueConverter
        {
            public FormatStringConverter(DecimalUpDown reference)
            {
                this.@ref = reference;
            }

            private DecimalUpDown @ref;

            public object Convert(object value, Type TargetType, object parameter, CultureInfo culture)
            {
                // With no format string the decimal is passed through unchanged. Otherwise it is a
                // composite format: "{0:0.00} mm" turns 3 into "3.00 mm".
                if (this.@ref.FormatString.IsNullOrEmpty())
                    return value;

                return string.Format(this.@ref.FormatString, (decimal)value);
            }

            public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
            {
                // Strips the formatting text by returning the first space-separated token that
                // parses as a decimal, as text rather than as a number. If no token parses, the
                // whole input is returned unchanged.
                foreach (var str in value.ToString().Split(' '))
                {
                    decimal num;
                    if (decimal.TryParse(str, out num))
                        return str;
                }
                return value;
            }
        }

        #endregion
    }
}
