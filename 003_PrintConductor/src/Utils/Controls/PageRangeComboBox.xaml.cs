namespace Utils.Controls
{
	using System;
	using System.CodeDom.Compiler;
	using System.ComponentModel;
	using System.Diagnostics;
	using System.Runtime.CompilerServices;
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Controls.Primitives;
	using System.Windows.Markup;
	using System.Windows.Media;

	public class PageRangeComboBox : UserControl, IComponentConnector, IStyleConnector
	{
		/// <summary>
		/// Which page-range syntax an entry accepts: plain ranges, or ranges without subsets.
		/// </summary>
		public enum ValidationRuleType
		{
			Simple,
			NoSubsets
		}

		private RadioButton AllPages_rbt;

		private RadioButton PageRange_rbt;

		private ComboBoxPickerHelper pickerHelper;

		public static readonly DependencyProperty TextProperty;

		public static readonly DependencyProperty ComboBox_Static_BorderProperty;

		public static readonly DependencyProperty ComboBox_Static_GlyphProperty;

		public static readonly DependencyProperty ComboBox_Static_BackgroundProperty;

		private bool isApplied;

		private string previousText;

		internal ComboBox PageRangeCombo;

		private bool contentLoaded;

		[MethodImpl(MethodImplOptions.NoInlining)]
		public PageRangeComboBox()
		{
			this.pickerHelper = new ComboBoxPickerHelper();
			this.InitializeComponent();
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void OnLoaded(object a, RoutedEventArgs b)
		{
			this.pickerHelper.Attach(this.PageRangeCombo, qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81306), qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81994));
			this.AllPages_rbt = (this.PageRangeCombo.Template.FindName(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(82774), this.PageRangeCombo) as RadioButton);
			this.PageRange_rbt = (this.PageRangeCombo.Template.FindName(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(82802), this.PageRangeCombo) as RadioButton);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public override void OnApplyTemplate()
		{
			base.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81454)] = this.ComboBox_Static_Border;
			base.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81482)] = this.ComboBox_Static_Background;
			base.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81518)] = this.ComboBox_Static_Glyph;
		}

		public string Text
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return (string)base.GetValue(PageRangeComboBox.TextProperty);
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				base.SetValue(PageRangeComboBox.TextProperty, value);
			}
		}

		public SolidColorBrush ComboBox_Static_Border
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return (SolidColorBrush)base.GetValue(PageRangeComboBox.ComboBox_Static_BorderProperty);
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				base.SetValue(PageRangeComboBox.ComboBox_Static_BorderProperty, value);
			}
		}

		public SolidColorBrush ComboBox_Static_Glyph
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return (SolidColorBrush)base.GetValue(PageRangeComboBox.ComboBox_Static_GlyphProperty);
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				base.SetValue(PageRangeComboBox.ComboBox_Static_GlyphProperty, value);
			}
		}

		public LinearGradientBrush ComboBox_Static_Background
		{
			[MethodImpl(MethodImplOptions.NoInlining)]
			get
			{
				return (LinearGradientBrush)base.GetValue(PageRangeComboBox.ComboBox_Static_BackgroundProperty);
			}
			[MethodImpl(MethodImplOptions.NoInlining)]
			set
			{
				base.SetValue(PageRangeComboBox.ComboBox_Static_BackgroundProperty, value);
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void OnPopupOpened(object a, EventArgs b)
		{
			this.isApplied = false;
			this.previousText = this.Text;
			if (this.Text == qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(23898))
			{
				this.Text = "";
			}
			if (this.Text == "")
			{
				this.AllPages_rbt.IsChecked = new bool?(true);
				return;
			}
			this.PageRange_rbt.IsChecked = new bool?(true);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void OnPopupClosed(object a, EventArgs b)
		{
			if (this.isApplied)
			{
				if (this.Text == "")
				{
					this.Text = qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(23898);
					return;
				}
			}
			else
			{
				this.Text = (this.previousText ?? "");
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void OnApplyClick(object a, RoutedEventArgs b)
		{
			this.isApplied = true;
			this.PageRangeCombo.IsDropDownOpen = false;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void OnCancelClick(object a, RoutedEventArgs b)
		{
			this.PageRangeCombo.IsDropDownOpen = false;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void OnAllPagesClick(object a, RoutedEventArgs b)
		{
			this.Text = "";
		}

		[DebuggerNonUserCode]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void InitializeComponent()
		{
			if (this.contentLoaded)
			{
				return;
			}
			this.contentLoaded = true;
			Uri resourceLocator = new Uri(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(82832), UriKind.Relative);
			Application.LoadComponent(this, resourceLocator);
		}

		[DebuggerNonUserCode]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[MethodImpl(MethodImplOptions.NoInlining)]
		void IComponentConnector.Connect(int connectionId, object target)
		{
			switch (connectionId)
			{
				case 1:
					((PageRangeComboBox)target).Loaded += this.OnLoaded;
					return;
				case 2:
					this.PageRangeCombo = (ComboBox)target;
					return;
				default:
					this.contentLoaded = true;
					return;
			}
		}

		[DebuggerNonUserCode]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[MethodImpl(MethodImplOptions.NoInlining)]
		void IStyleConnector.Connect(int connectionId, object target)
		{
			switch (connectionId)
			{
				case 3:
					((Popup)target).Opened += this.OnPopupOpened;
					((Popup)target).Closed += this.OnPopupClosed;
					return;
				case 4:
					((RadioButton)target).Click += this.OnAllPagesClick;
					return;
				case 5:
					((Button)target).Click += this.OnCancelClick;
					return;
				case 6:
					((Button)target).Click += this.OnApplyClick;
					return;
				default:
					return;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		static PageRangeComboBox()
		{
			PageRangeComboBox.TextProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(82192), typeof(string), typeof(PageRangeComboBox), new UIPropertyMetadata(string.Empty));
			PageRangeComboBox.ComboBox_Static_BorderProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81844), typeof(SolidColorBrush), typeof(PageRangeComboBox), new PropertyMetadata(new SolidColorBrush(Func.ToColor(4289506476u))));
			PageRangeComboBox.ComboBox_Static_GlyphProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81892), typeof(SolidColorBrush), typeof(PageRangeComboBox), new PropertyMetadata(new SolidColorBrush(Func.ToColor(4284506208u))));
			PageRangeComboBox.ComboBox_Static_BackgroundProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81938), typeof(LinearGradientBrush), typeof(PageRangeComboBox), new PropertyMetadata(new LinearGradientBrush(Func.ToColor(4293980400u), Func.ToColor(4293256677u), new Point(0.0, 1.0), new Point(0.0, 0.0))));
		}
	}
}
