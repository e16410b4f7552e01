/*
 * A TextBox whose template shows a PasswordBox and a plain TextBox, with a button that switches
 * between masked and visible input. The control's own Text holds the value in both modes. While
 * masked, PasswordChanged mirrors the password into Text, and Loaded copies any Text set earlier
 * into the password box. OnApplyTemplate fetches the template parts, publishes the dependency
 * property values as resources on the control, and sizes the button. SizeChanged resizes the
 * button only when Height is left unset.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Utils.Controls
{
	public class PasswordEdit : TextBox
	{
		static PasswordEdit()
		{
			// The template with the parts named in OnApplyTemplate is the default style in Themes/Generic.xaml.
			DefaultStyleKeyProperty.OverrideMetadata(typeof(PasswordEdit), new FrameworkPropertyMetadata(typeof(PasswordEdit)));
		}

		/// <summary>
		/// These are filled by OnApplyTemplate and then used with no null checks, so the template
		/// must supply all three parts with these names and types.
		/// </summary>
		private Button _changeVisualStateButton;
		private PasswordBox _passwordBox;
		private TextBox _textBox;

		/// <summary>
		/// Icon brushes for normal, hot and disabled states. They are copied into Resources only in
		/// OnApplyTemplate, so a value set after the template is applied does not reach those
		/// resources.
		/// </summary>
		public static readonly DependencyProperty IconFillProperty = DependencyProperty.Register("IconFill", typeof(SolidColorBrush), typeof(PasswordEdit), new PropertyMetadata(Brushes.Green));
		public static readonly DependencyProperty IconFillHotProperty = DependencyProperty.Register("IconFillHot", typeof(SolidColorBrush), typeof(PasswordEdit), new PropertyMetadata(Brushes.Red));
		public static readonly DependencyProperty IconFillDisabledProperty = DependencyProperty.Register("IconFillDisabled", typeof(SolidColorBrush), typeof(PasswordEdit), new PropertyMetadata(Brushes.Gray));
		/// <summary>
		/// Both icon geometries default to a 16 by 16 rectangle. The click handler swaps
		/// CurrentIconData between the two.
		/// </summary>
		public static readonly DependencyProperty CloseIconPathDataProperty = DependencyProperty.Register("CloseIconPathData", typeof(Geometry), typeof(PasswordEdit), new PropertyMetadata(new RectangleGeometry(new Rect(0, 0, 16, 16))));
		public static readonly DependencyProperty OpenIconPathDataProperty = DependencyProperty.Register("OpenIconPathData", typeof(Geometry), typeof(PasswordEdit), new PropertyMetadata(new RectangleGeometry(new Rect(0, 0, 16, 16))));
		/// <summary>
		/// Button width divided by button height: 2.0 gives a button twice as wide as it is tall.
		/// </summary>
		public static readonly DependencyProperty IconXYRatioProperty = DependencyProperty.Register("IconXYRatio", typeof(double), typeof(PasswordEdit), new PropertyMetadata(1.0));
		public static readonly DependencyProperty TextLeftPaddingProperty = DependencyProperty.Register("TextLeftPadding", typeof(double), typeof(PasswordEdit), new PropertyMetadata(0.0));
		public static readonly DependencyProperty IconVertPaddingProperty = DependencyProperty.Register("IconVertPadding", typeof(double), typeof(PasswordEdit), new PropertyMetadata(3.0));
		public static readonly DependencyProperty IconRightPaddingProperty = DependencyProperty.Register("IconRightPadding", typeof(double), typeof(PasswordEdit), new PropertyMetadata(3.0));

		public SolidColorBrush IconFill
		{
			get { return (SolidColorBrush)GetValue(IconFillProperty); }
			set { SetValue(IconFillProperty, value); }
		}

		public SolidColorBrush IconFillHot
		{
			get { return (SolidColorBrush)GetValue(IconFillHotProperty); }
			set { SetValue(IconFillHotProperty, value); }
		}

		public SolidColorBrush IconFillDisabled
		{
			get { return (SolidColorBrush)GetValue(IconFillDisabledProperty); }
			set { SetValue(IconFillDisabledProperty, value); }
		}

		public Geometry CloseIconPathData
		{
			get { return (Geometry)GetValue(CloseIconPathDataProperty); }
			set { SetValue(CloseIconPathDataProperty, value); }
		}

		public Geometry OpenIconPathData
		{
			get { return (Geometry)GetValue(OpenIconPathDataProperty); }
			set { SetValue(OpenIconPathDataProperty, value); }
		}

		public double IconXYRatio
		{
			get { return (double)GetValue(IconXYRatioProperty); }
			set { SetValue(IconXYRatioProperty, value); }
		}

		public double TextLeftPadding
		{
			get { return (double)GetValue(TextLeftPaddingProperty); }
			set { SetValue(TextLeftPaddingProperty, value); }
		}

		public double IconVertPadding
		{
			get { return (double)GetValue(IconVertPaddingProperty); }
			set { SetValue(IconVertPaddingProperty, value); }
		}

		public double IconRightPadding
		{
			get { return (double)GetValue(IconRightPaddingProperty); }
			set { SetValue(IconRightPaddingProperty, value); }
		}

		public override void OnApplyTemplate()
		{
			_passwordBox = GetTemplateChild("PART_PasswordBox") as PasswordBox;
			_textBox = GetTemplateChild("PART_TextBox") as TextBox;
			_changeVisualStateButton = GetTemplateChild("PART_ChangeVisualStateButton") as Button;

			_changeVisualStateButton.Click += OnChangeVisualStateClick;

			// Values are placed in the control's Resources so the template can refer to them by
			// key.
			Resources["IconFill"] = IconFill;
			Resources["IconFillHot"] = IconFillHot;
			Resources["IconFillDisabled"] = IconFillDisabled;
			// The icon starts as the closed one, and the click handler switches it when the text
			// is revealed or masked again.
			Resources["CurrentIconData"] = CloseIconPathData;
			Resources["CloseIconPathData"] = CloseIconPathData;
			Resources["OpenIconPathData"] = OpenIconPathData;

			// The button is square-ish: height is the control height minus top and bottom icon
			// padding, width is that times IconXYRatio. For Height 26, padding 3 and ratio 1: 20 x
			// 20, text right padding 23.
			double buttonHeight = System.Math.Max(0, (double.IsNaN(Height) ? ActualHeight : Height) - 2 * IconVertPadding);
			// Unsubscribing first means a second template application still leaves only one
			// handler attached.
			SizeChanged -= PasswordEdit_SizeChanged;
			SizeChanged += PasswordEdit_SizeChanged;
			double buttonWidth = buttonHeight * IconXYRatio;
			// The text keeps 3 units clear of the button, in addition to the button's own width.
			double textRightPadding = 3 + buttonWidth;
			Resources["ButtonWidth"] = buttonWidth;
			Resources["ButtonHeight"] = buttonHeight;
			Resources["ButtonPadding"] = new Thickness(0, 0, IconRightPadding, 0);
			_changeVisualStateButton.Width = buttonWidth;
			_changeVisualStateButton.Height = buttonHeight;
			Resources["TextBoxPadding"] = new Thickness(TextLeftPadding, 0, textRightPadding, 0);

			// When the control loads, the password box receives whatever Text was set before then,
			// for example from a binding.
			Loaded += OnLoaded;
			_passwordBox.PasswordChanged += OnPasswordChanged;
		}

		private void PasswordEdit_SizeChanged(object sender, SizeChangedEventArgs e)
		{
			// An unset Height (NaN) sizes the button from the rendered height instead.
			if (_changeVisualStateButton == null || !double.IsNaN(Height)) return;
			// With ActualHeight 30, padding 3 and ratio 1.5, the button is 24 high and 36 wide,
			// and the text right padding is 39.
			double buttonHeight = System.Math.Max(0, ActualHeight - 2 * IconVertPadding);
			double buttonWidth = buttonHeight * IconXYRatio;
			Resources["ButtonWidth"] = buttonWidth;
			Resources["ButtonHeight"] = buttonHeight;
			_changeVisualStateButton.Width = buttonWidth;
			_changeVisualStateButton.Height = buttonHeight;
			Resources["TextBoxPadding"] = new Thickness(TextLeftPadding, 0, 3 + buttonWidth, 0);
		}

		private void OnChangeVisualStateClick(object sender, RoutedEventArgs e)
		{
			// A visible password box means the input is masked, so this branch reveals it: it
			// copies the password into Text, hides the box and puts the caret at the end.
			if (_passwordBox.Visibility == Visibility.Visible)
			{
				Resources["CurrentIconData"] = Resources["OpenIconPathData"];
				Text = _passwordBox.Password;
				_passwordBox.Visibility = Visibility.Collapsed;
				_textBox.CaretIndex = Text.Length;
				_textBox.Focus();
			}
			else
			{
				Resources["CurrentIconData"] = Resources["CloseIconPathData"];
				// Password is set while the box is still collapsed, so the PasswordChanged this
				// raises is ignored by OnPasswordChanged and does not write back into Text.
				_passwordBox.Password = Text;
				_passwordBox.Visibility = Visibility.Visible;
				// PasswordBox offers no public way to move the caret, so its non-public Select
				// method is called through reflection, starting at Text.Length.
				_passwordBox.GetType().GetMethod("Select", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Invoke(_passwordBox, new object[] { Text.Length, 1 });
				_passwordBox.Focus();
			}
		}

		private void OnLoaded(object sender, System.EventArgs e)
		{
			_passwordBox.Password = Text;
		}

		private void OnPasswordChanged(object sender, RoutedEventArgs e)
		{
			// While the plain text box is showing, Text is edited directly. Only the masked mode
			// needs to copy from the password box.
			if (_passwordBox.Visibility == Visibility.Visible)
			{
				Text = _passwordBox.Password;
			}
		}
	}
}
