/*
 * A search box built on TextBox whose template supplies an inner text box and a button that shows
 * the search icon and clears the text. OnApplyTemplate fetches both parts, copies the icon brushes
 * and geometry into the control's Resources under fixed keys for the template to look up, sizes
 * the button from the control height, and hooks the click, text-change and size-change handlers.
 * While the text is empty the icon uses the magnifier geometry with the configured fills;
 * otherwise it uses the cross geometry with two fixed brushes. Pressing the button empties the
 * inner text and then calls OnClearTextBtnClicked. A separate multi-value converter flattens a
 * single string onto one line.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
namespace Utils.Controls {
	public class SearchTextEdit: TextBox {
			   /// <summary>
			   /// Both template parts stay null until OnApplyTemplate runs, which is why
			   /// SearchTextEdit_SizeChanged checks btn2Cross before using it.
			   /// </summary>
			   private Button btn2Cross;
			   private TextBox txtMain;
			   /// <summary>
			   /// The values of these properties reach the template only through Resources, which
			   /// are written in OnApplyTemplate, on text changes and on size changes, not when a
			   /// property itself changes.
			   /// </summary>
			   public static readonly DependencyProperty IconFillProperty;
			   public static readonly DependencyProperty IconFillHotProperty;
			   public static readonly DependencyProperty IconFillDisabledProperty;
			   public static readonly DependencyProperty Magnifier_IconPathDataProperty;
			   public static readonly DependencyProperty Cross_IconPathDataProperty;
			   public static readonly DependencyProperty IconXYRatioProperty;
			   public static readonly DependencyProperty TextLeftPaddingProperty;
			   public static readonly DependencyProperty IconVertPaddingProperty;
			   public static readonly DependencyProperty IconRightPaddingProperty;
				/// <summary>
				/// Emptying the inner box raises its TextChanged synchronously, so
				/// txtMain_TextChanged runs before the callback below is invoked.
				/// </summary>
				[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]  
 private  void ClearText(object sender, RoutedEventArgs e) {
		    		txtMain.Text = "";
		    		OnClearTextBtnClicked?.Invoke();
				     }
				/// <summary>
				/// Called after the cross button has cleared the text.
				/// </summary>
				public Action OnClearTextBtnClicked;
				/// <summary>
				/// Swaps the geometry and the fill brushes held in Resources, testing this
				/// control's own Text rather than the inner box's Text.
				/// </summary>
				[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]  
 private  void txtMain_TextChanged(object sender,EventArgs e) {
		    		if (Text.IsEmpty()) {//Magnifier
		    		this.Resources["Icon_PathData"] = Magnifier_IconPathData;
		    		this.Resources["IconFill"] = IconFill;
		    		this.Resources["IconFillHot"] = IconFillHot;
		    		        	   			return;
		    		        	   		} else {//Cross
		    		this.Resources["Icon_PathData"] = Cross_IconPathData;
		    		// The cross state uses fixed brushes built here, so IconFill and IconFillHot
		    		// affect only the magnifier state, and IconFillDisabled is not touched by
		    		// either branch.
		    		this.Resources["IconFill"]=new System.Windows.Media.SolidColorBrush(Func.ToColor( 0xFFCF2828));
		    		this.Resources["IconFillHot"]=new System.Windows.Media.SolidColorBrush(Func.ToColor( 0xFFEF4848));
		    		}
				     }
				[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]  
 public override void OnApplyTemplate() {
	    		base.OnApplyTemplate();
		    		// This assignment goes to a static field, so every instance writes the same
		    		// field and the control templated last sets the value.
		    		TxtBackgroundConverter.defBackground = Background;
		    		// Both parts must exist under these names, because the lines below dereference
		    		// them without checks.
		    		txtMain = this.GetTemplateChild("PART_SearchTextBox") as TextBox;
		    		btn2Cross = this.GetTemplateChild("PART_Clear_TextChange_Button") as Button;
		    btn2Cross.Click += ClearText;
		    		Resources["IconFill"] = IconFill;
		    		Resources["IconFillHot"] = IconFillHot;
		    		Resources["IconFillDisabled"] = IconFillDisabled;
		    		Resources["Icon_PathData"]=Magnifier_IconPathData;//Icon Hot area, ratio x/y & left margin
		    		// Icon size is derived from the explicit Height; an unset Height (NaN) uses the
		    		// rendered height, updated on size changes. Example: Height 24, IconVertPadding
		    		// 3, IconXYRatio 1 gives an 18 by 18 icon.
		    		double IconHgtMax = Math.Max(0, (double.IsNaN(this.Height) ? this.ActualHeight : this.Height) - 2*this.IconVertPadding);
		    		// Removing before adding keeps a single subscription if the template is
		    		// applied again. The handler is needed because ActualHeight is still 0 before
		    		// the first layout, so an auto-height control starts with a zero-size icon.
		    		SizeChanged -= SearchTextEdit_SizeChanged;
		    		SizeChanged += SearchTextEdit_SizeChanged;
		    		double IconWdtMax = IconHgtMax*IconXYRatio;
		    		// The right margin reserves the icon width plus 3. Example: ActualHeight 30,
		    		// IconVertPadding 3 and IconXYRatio 1.5 give a 24-high, 36-wide icon and a
		    		// right margin of 39.
		    		double iconAreaWdt = 3 + IconWdtMax;
		    		Resources["IconWdth"] = IconWdtMax;
		    		Resources["IconHgt"] = IconHgtMax;
		    		Resources["IconRightOffset"] = new Thickness(0, 0, IconRightPadding, 0);
		    		btn2Cross.Width = IconWdtMax;
		    		btn2Cross.Height = IconHgtMax;
		    		Resources["BorderMargin"] = new Thickness(TextLeftPadding, 0, iconAreaWdt, 0);
		    // The icon is seeded as the magnifier above whatever the current Text is, and it
		    // changes only when a later text change runs the handler.
		    txtMain.TextChanged += txtMain_TextChanged;
	    }
 /// <summary>
 /// Recomputes the icon size for auto-height controls only. With an explicit Height, the size set
 /// in OnApplyTemplate already holds and this handler returns at once.
 /// </summary>
 private void SearchTextEdit_SizeChanged(object sender, SizeChangedEventArgs e) {
		    		if (btn2Cross == null || !double.IsNaN(this.Height)) return;
		    		// Max clamps a control shorter than both paddings. Example: ActualHeight 4
		    		// with IconVertPadding 3 gives -2, which becomes 0.
		    		double IconHgtMax = Math.Max(0, this.ActualHeight - 2*this.IconVertPadding);
		    		double IconWdtMax = IconHgtMax*IconXYRatio;
		    		Resources["IconWdth"] = IconWdtMax;
		    		Resources["IconHgt"] = IconHgtMax;
		    		btn2Cross.Width = IconWdtMax;
		    		btn2Cross.Height = IconHgtMax;
		    		// This must follow the same formula as iconAreaWdt in OnApplyTemplate, or the
		    		// text area will shift after a resize.
		    		Resources["BorderMargin"] = new Thickness(TextLeftPadding, 0, 3 + IconWdtMax, 0);
	    }
 public System.Windows.Media.SolidColorBrush IconFill { [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get { return (System.Windows.Media.SolidColorBrush) this.GetValue(IconFillProperty); } [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] set { this.SetValue(IconFillProperty, value); } }
 public System.Windows.Media.SolidColorBrush IconFillHot { [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get { return (System.Windows.Media.SolidColorBrush) this.GetValue(IconFillHotProperty); } [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] set { this.SetValue(IconFillHotProperty, value); } }
 public System.Windows.Media.SolidColorBrush IconFillDisabled { [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get { return (System.Windows.Media.SolidColorBrush) this.GetValue(IconFillDisabledProperty); } [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] set { this.SetValue(IconFillDisabledProperty, value); } }
 public System.Windows.Media.Geometry Magnifier_IconPathData { [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get { return (System.Windows.Media.Geometry) this.GetValue(Magnifier_IconPathDataProperty); } [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] set { this.SetValue(Magnifier_IconPathDataProperty, value); } }
 public System.Windows.Media.Geometry Cross_IconPathData { [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get { return (System.Windows.Media.Geometry) this.GetValue(Cross_IconPathDataProperty); } [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] set { this.SetValue(Cross_IconPathDataProperty, value); } }
 /// <summary>
 /// Multiplies the icon height to get the icon width and the button width.
 /// </summary>
 public double IconXYRatio { [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get { return (double) this.GetValue(IconXYRatioProperty); } [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] set { this.SetValue(IconXYRatioProperty, value); } }
 /// <summary>
 /// Becomes the left inset of BorderMargin.
 /// </summary>
 public double TextLeftPadding { [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get { return (double) this.GetValue(TextLeftPaddingProperty); } [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] set { this.SetValue(TextLeftPaddingProperty, value); } }
 /// <summary>
 /// Subtracted twice from the height, once for the top and once for the bottom.
 /// </summary>
 public double IconVertPadding { [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get { return (double) this.GetValue(IconVertPaddingProperty); } [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] set { this.SetValue(IconVertPaddingProperty, value); } }
 /// <summary>
 /// Placed into IconRightOffset only in OnApplyTemplate, so it is not updated on resize.
 /// </summary>
 public double IconRightPadding {[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] get { return (double)this.GetValue(IconRightPaddingProperty); }[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] set{this.SetValue(IconRightPaddingProperty, value); }}
				
				[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] 
 static SearchTextEdit(){
			// The template with the PART_ parts is the default style in Themes/Generic.xaml.
			DefaultStyleKeyProperty.OverrideMetadata(typeof(SearchTextEdit), new FrameworkPropertyMetadata(typeof(SearchTextEdit)));
			// Defaults are a green fill, a red hot fill, a gray disabled fill, 16 by 16 rectangles
			// for both geometries, a ratio of 1, a left padding of 0, a vertical padding of 3 and
			// a right padding of 6.
			IconFillProperty = DependencyProperty.Register("IconFill", typeof(SolidColorBrush), typeof(SearchTextEdit), new PropertyMetadata(Brushes.Green));
			IconFillHotProperty = DependencyProperty.Register("IconFillHot", typeof(SolidColorBrush), typeof(SearchTextEdit), new PropertyMetadata(Brushes.Red));
			IconFillDisabledProperty = DependencyProperty.Register("IconFillDisabled", typeof(SolidColorBrush), typeof(SearchTextEdit), new PropertyMetadata(Brushes.Gray));
			Magnifier_IconPathDataProperty = DependencyProperty.Register("Magnifier_IconPathData", typeof(Geometry), typeof(SearchTextEdit), new PropertyMetadata(new RectangleGeometry(new Rect(0, 0, 16, 16))));
			Cross_IconPathDataProperty = DependencyProperty.Register("Cross_IconPathData", typeof(Geometry), typeof(SearchTextEdit), new PropertyMetadata(new RectangleGeometry(new Rect(0, 0, 16, 16))));
			IconXYRatioProperty = DependencyProperty.Register("IconXYRatio", typeof(double), typeof(SearchTextEdit), new PropertyMetadata(1.0));
			TextLeftPaddingProperty = DependencyProperty.Register("TextLeftPadding", typeof(double), typeof(SearchTextEdit), new PropertyMetadata(0.0));
			IconVertPaddingProperty = DependencyProperty.Register("IconVertPadding", typeof(double), typeof(SearchTextEdit), new PropertyMetadata(3.0));
			IconRightPaddingProperty = DependencyProperty.Register("IconRightPadding",typeof(double), typeof(SearchTextEdit), new PropertyMetadata(6.0)); 
		}
	}
/// <summary>
/// Works one way only, turning a bound string into single-line text.
/// </summary>
public class WatermarkPickerConverter :IMultiValueConverter {
	[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] 
 public object Convert( object[] values, Type TargetType,  object parameter,  System.Globalization.CultureInfo culture){
				// Each CR and each LF becomes one space, so "a\r\nb" gives "a  b" with two spaces.
				if (values.Length==1 && values[0] is string)
					return (values[0] as string).Replace('\n',' ').Replace('\r', ' ');
				// Any other input, such as two values or a non-string, returns UnsetValue, so the
				// binding falls back to its fallback or default value.
				return  DependencyProperty.UnsetValue;
				        	   	}
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)] 
 public object[] ConvertBack( object value, Type[] targetTypes,  object parameter,  System.Globalization.CultureInfo culture){
	    									// The conversion cannot be reversed, so a two-way
	    									// binding through this converter fails when it writes
	    									// back.
	    									throw new NotSupportedException();
				        	   	}
}	
}
