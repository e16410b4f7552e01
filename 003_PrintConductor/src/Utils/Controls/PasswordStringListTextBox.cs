/*
 * Two WPF multi-value converters turn a text value and a boolean mode flag into display text, and
 * a combo-box user control edits that text behind a hidden/visible toggle. The first converter
 * masks or quotes each trimmed non-blank line, while the second masks every character but line
 * breaks and sends edits back to the first binding. The control finds its editable text box and
 * eye button in the combo box template once loaded. Opening the drop-down saves Text, and closing
 * restores it unless a removal was flagged. Closing also returns the control to hidden mode.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Controls.Primitives;
using System.ComponentModel;
using Utils.Localization;

namespace Utils.Controls
{
    /// <summary>
    /// Expects values[0] to be the text and values[1] to be the mode flag, and only converts one
    /// way.
    /// </summary>
    public class PasswordDelimitedTextConverter : IMultiValueConverter
    {
        /// <summary>
        /// Replaces a line with one mask symbol per character, so "abc" becomes three symbols.
        /// </summary>
        private string CovertSymbol(string val)
        {
            return new string('●', val.Length);
        }

        public object Convert(object[] values, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (values.Length == 2)
            {
                if (values[0] is string stringVal)
                {
                    if (values[1] is bool IsPasswordMode)
                    {
                        if (stringVal.IsNullOrEmpty()) return T._("", "");

                        // Splits on '\n' only, and trimming then strips a trailing '\r'; blank
                        // pieces are dropped, so "a\r\n\r\nb" gives ["a","b"].
                        var lines = stringVal.Split('\n').Select(x => x.Trim()).Where(p => !p.IsNullOrEmpty()).ToList();
                        if (!lines.IsNullOrEmpty())
                        {
                            string sRes = "";
                            if (IsPasswordMode)
                            {
                                // Each kept line becomes its mask followed by "\n", so the result
                                // ends with a newline.
                                lines.ForEach(x=>sRes += CovertSymbol(x) + "\n");
                            }
                            else
                            {
                                // Lines are quoted and joined with ", ", and a line equal to the
                                // last line gets no separator, so ["a","b"] yields "a" and "b" in
                                // quotes separated by a comma and space.
                                lines.ForEach(x => sRes += x == lines.Last() ? "\"" + x + "\"" : "\"" + x + "\", ");
                            }
                            return sRes;

                        }
                    }
                }
            }
            // Any other input shape (a wrong count, a non-string, a non-bool or no non-blank
            // lines) returns the first value unchanged.
            return values[0];
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    /// <summary>
    /// Unlike the delimited converter, keeps the text's exact layout, so the masked text has the
    /// same line structure as the real one.
    /// </summary>
    public class PasswordListTextConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type TargetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (values.Length == 2)
            {
                bool IsPasswordMode;

                if (values[0] is string stringVal)
                {
                    if (values[1] is bool modeVal)
                    {
                        IsPasswordMode = modeVal;

                        if (IsPasswordMode)
                        {
                            string sRes = "";
                            foreach (char ch in stringVal)
                            {
                                // Carriage returns and newlines are kept as they are, so "ab\ncd"
                                // becomes two symbols, a newline and two symbols.
                                sRes += (ch == '\n' || ch == '\r' ? ch : '●').ToString();
                            }
                            return sRes;
                        }
                    }
                }
            }
            // Outside password mode the raw text is shown.
            return values[0];
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            // An edited value goes back to the text source only, and Binding.DoNothing leaves the
            // mode source untouched.
            return new object[] { value, Binding.DoNothing };
        }
    }

    /// <summary>
    /// Interaction logic for PasswordStringListComboBox.xaml
    /// </summary>
    public partial class PasswordStringListComboBox : UserControl, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged (string propertyName)
        {
            PropertyChanged?.Invoke (this, new PropertyChangedEventArgs (propertyName));
        }

        /// <summary>
        /// A plain property that starts true; bindings learn of its changes only through the
        /// notification raised in OnHiddenButton.
        /// </summary>
        public bool HiddenMode { get; set; } = true;

        /// <summary>
        /// Template parts assigned in OnLoaded stay null until then, and OnHiddenButton
        /// dereferences both, so it must not run earlier.
        /// </summary>
        private TextBox Editable_tbx;
        private IconButton Eye_btn;

        public PasswordStringListComboBox ()
        {
            InitializeComponent ();
        }

        private ComboBoxPickerHelper helper = new ComboBoxPickerHelper ();

        private void OnLoaded (object sender, RoutedEventArgs e)
        {
            helper.Attach (RootCombobox_cbx, "comboBox", "");
            Editable_tbx = RootCombobox_cbx.Template.FindName ("PART_EditableTextBox", RootCombobox_cbx) as TextBox;
            Eye_btn = RootCombobox_cbx.Template.FindName ("Eye_btn", RootCombobox_cbx) as IconButton;
        }
        /// <summary>
        /// Copies the current brush values into Resources under matching keys; later changes to
        /// these properties are not copied unless this runs again.
        /// </summary>
        public override void OnApplyTemplate ()
        {
            Resources ["ComboBox_Static_Border"] = ComboBox_Static_Border;
            Resources ["ComboBox_Static_Background"] = ComboBox_Static_Background;
            Resources ["ComboBox_Static_Glyph"] = ComboBox_Static_Glyph;
        }

        public string Text
        {
            get { return (string)GetValue (TextProperty); }
            set { SetValue (TextProperty, value); }
        }

        /// <summary>
        /// Gray when Text is null or empty, else Foreground; it is re-read only when the empty-name
        /// notification fires.
        /// </summary>
        public Brush TextColor => (Text.IsNullOrEmpty () ? Brushes.Gray : Foreground);

        public static readonly DependencyProperty TextProperty =
                    DependencyProperty.Register ("Text", typeof (string), typeof (PasswordStringListComboBox),
                    new UIPropertyMetadata (string.Empty));


        #region Style properties
        public SolidColorBrush ComboBox_Static_Border
        {
            get { return (SolidColorBrush)GetValue(ComboBox_Static_BorderProperty); }
            set { SetValue(ComboBox_Static_BorderProperty, value); }
        }
        public SolidColorBrush ComboBox_Static_Glyph
        {
            get { return (SolidColorBrush)GetValue(ComboBox_Static_GlyphProperty); }
            set { SetValue(ComboBox_Static_GlyphProperty, value); }
        }
        public LinearGradientBrush ComboBox_Static_Background
        {
            get { return (LinearGradientBrush)GetValue(ComboBox_Static_BackgroundProperty); }
            set { SetValue(ComboBox_Static_BackgroundProperty, value); }
        }
        public static readonly DependencyProperty ComboBox_Static_BorderProperty =
          DependencyProperty.Register("ComboBox_Static_Border", typeof(SolidColorBrush), typeof(PasswordStringListComboBox),
          new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xFFACACAC))));

        public static readonly DependencyProperty ComboBox_Static_GlyphProperty =
           DependencyProperty.Register("ComboBox_Static_Glyph", typeof(SolidColorBrush), typeof(PasswordStringListComboBox),
           new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xFF606060))));

        public static readonly DependencyProperty ComboBox_Static_BackgroundProperty =
          DependencyProperty.Register("ComboBox_Static_Background", typeof(LinearGradientBrush), typeof(PasswordStringListComboBox),
          new PropertyMetadata(new LinearGradientBrush(Func.ToColor(0xFFF0F0F0), Func.ToColor(0xFFE5E5E5), new Point(0, 1), new Point(0, 0))));
        #endregion

        /// <summary>
        /// State shared by the popup handlers for one open-close cycle.
        /// </summary>
        bool wasEntryRemoved;
        string textBeforeOpening;
        private void OnPopUp_Opened (object sender, EventArgs e)
        {
            textBeforeOpening = Text;
            wasEntryRemoved = false;

            // An empty value in hidden mode switches straight to visible editing, so the user can
            // type a first entry.
            if (Text.IsNullOrEmpty () && HiddenMode) OnHiddenButton ();
        }

        private void OnPopUp_Closed (object sender, EventArgs e)
        {
            // Unless an entry was removed, any text typed or selected while open is reverted to
            // the saved value, and null becomes "".
            if (!wasEntryRemoved) Text = textBeforeOpening ?? "";
            
            // OnHiddenButton toggles, so it is called only when visible; this leaves the control
            // hidden after every close.
            if (!HiddenMode) OnHiddenButton ();
        }

        private void OnRemoved(object sender, RoutedEventArgs e)
        {
            // The flag is set before closing so that the Closed handler keeps the current Text.
            wasEntryRemoved = true;
            RootCombobox_cbx.IsDropDownOpen = false;
        }

        private void OnSetProfile(object sender, RoutedEventArgs e)
        {
            // Only closes, so the Closed handler reverts Text to the value saved on opening.
            RootCombobox_cbx.IsDropDownOpen = false;
        }


        private void Eye_btn_Click (object sender, RoutedEventArgs e)
        {
            OnHiddenButton ();
        }

        /// <summary>
        /// Flips HiddenMode and makes the text box editable and focused when visible, or read-only
        /// when hidden.
        /// </summary>
        private void OnHiddenButton ()
        {
            if (HiddenMode)
            {
                HiddenMode = false;
                Editable_tbx.IsReadOnly = false;
                Editable_tbx.Focus ();
                // The hot and pressed icons share one template, looked up by key in the combo box
                // resources.
                Eye_btn.IconTemplate = (DataTemplate)RootCombobox_cbx.Resources ["NonHideIcon"];
                Eye_btn.IconTemplateHot = Eye_btn.IconTemplatePressed = (DataTemplate)RootCombobox_cbx.Resources ["NonHideIconHot"];

            }
            else
            {
                HiddenMode = true;
                Editable_tbx.IsReadOnly = true;

                Eye_btn.IconTemplate = (DataTemplate)RootCombobox_cbx.Resources ["HideIcon"];
                Eye_btn.IconTemplateHot = Eye_btn.IconTemplatePressed = (DataTemplate)RootCombobox_cbx.Resources ["HideIconHot"];
            }

            // An empty property name makes WPF bindings re-read every property, including
            // TextColor and the HiddenMode input of the converters.
            OnPropertyChanged ("");
        }
    }
}
