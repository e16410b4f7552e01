namespace Utils.Controls
{
	using System;
	using System.CodeDom.Compiler;
	using System.ComponentModel;
	using System.Diagnostics;
	using System.Resources;
	using System.Runtime.CompilerServices;
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Media;
	using System.Windows.Media.Animation;

	public class RecurseSubfoldersComboBox : UserControl, INotifyPropertyChanged, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
	{
		public event PropertyChangedEventHandler PropertyChanged;

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected virtual void OnPropertyChanged(string propertyName)
		{
			this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}

		public static readonly DependencyProperty RecurseSubfoldersProperty;

		public bool RecurseSubfolders
		{
			get
			{
				return (bool)base.GetValue(RecurseSubfoldersProperty);
			}

			set
			{
				base.SetValue(RecurseSubfoldersProperty, value);
			}
		}

		public static readonly DependencyProperty ExcludeMasksProperty;

		public string ExcludeMasks
		{
			get
			{
				return (string)base.GetValue(ExcludeMasksProperty);
			}

			set
			{
				base.SetValue(ExcludeMasksProperty, value);
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public RecurseSubfoldersComboBox()
		{
			ComboBoxPickerHelper helper = new ComboBoxPickerHelper();
			this.pickerHelper = helper;

			this.InitializeComponent();
			return;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void RecurseSubfoldersCombo_Loaded(object sender, RoutedEventArgs e)
		{
			this.pickerHelper.Attach(this.RecurseSubfoldersCombo, "", "");
			return;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public override void OnApplyTemplate()
		{
			this.Resources["ComboBox.Static.Border"] = this.ComboBox_Static_Border;
			this.Resources["ComboBox.Static.Background"] = this.ComboBox_Static_Background;
			this.Resources["ComboBox.Static.Glyph"] = this.ComboBox_Static_Glyph;
			return;
		}

		private ComboBoxPickerHelper pickerHelper;

		public static readonly DependencyProperty ComboBox_Static_BorderProperty;

		public SolidColorBrush ComboBox_Static_Border
		{
			get
			{
				return (SolidColorBrush)base.GetValue(ComboBox_Static_BorderProperty);
			}

			set
			{
				base.SetValue(ComboBox_Static_BorderProperty, value);
			}
		}


		public static readonly DependencyProperty ComboBox_Static_GlyphProperty;

		public SolidColorBrush ComboBox_Static_Glyph
		{
			get
			{
				return (SolidColorBrush)base.GetValue(ComboBox_Static_GlyphProperty);
			}

			set
			{
				base.SetValue(ComboBox_Static_GlyphProperty, value);
			}
		}

		public static readonly DependencyProperty ComboBox_Static_BackgroundProperty;

		public LinearGradientBrush ComboBox_Static_Background
		{
			get
			{
				return (LinearGradientBrush)base.GetValue(ComboBox_Static_BackgroundProperty);
			}

			set
			{
				base.SetValue(ComboBox_Static_BackgroundProperty, value);
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void Popup_Opened(object sender, EventArgs e)
		{
			this.accepted = false;
			this.savedRecurseSubfolders = this.RecurseSubfolders;
			this.savedExcludeMasks = this.ExcludeMasks;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void Popup_Closed(object sender, EventArgs e)
		{
			if (!this.accepted)
			{
				this.RecurseSubfolders = savedRecurseSubfolders;
				this.ExcludeMasks = savedExcludeMasks;
			}
		}

		private bool accepted;

		private bool savedRecurseSubfolders;

		private string savedExcludeMasks;

		internal ComboBox RecurseSubfoldersCombo;

		private bool contentLoaded;

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void OkButton_Click(object sender, RoutedEventArgs e)
		{
			this.accepted = true;
			this.RecurseSubfoldersCombo.IsDropDownOpen = false;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void CancelButton_Click(object sender, RoutedEventArgs e)
		{
			this.RecurseSubfoldersCombo.IsDropDownOpen = false;
			return;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[DebuggerNonUserCode]
		public void InitializeComponent()
		{
			if (this.contentLoaded)
				return;
			this.contentLoaded = true;
			Uri resourceLocator = new Uri("/Utils;component/controls/RecurseSubfoldersComboBox.xaml", UriKind.Relative);
			Application.LoadComponent((object)this, resourceLocator);
			return;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[DebuggerNonUserCode]
		void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target)
		{
			if (connectionId == 1)
			{
				this.RecurseSubfoldersCombo = (global::System.Windows.Controls.ComboBox)target;
				this.RecurseSubfoldersCombo.Loaded += new RoutedEventHandler(this.RecurseSubfoldersCombo_Loaded);
				return;
			}
			this.contentLoaded = true;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[EditorBrowsable(EditorBrowsableState.Never)]
		[GeneratedCode("PresentationBuildTasks", "4.0.0.0")]
		[DebuggerNonUserCode]
		void System.Windows.Markup.IStyleConnector.Connect(int connectionId, object target)
		{
			switch (connectionId)
			{
				case 2:
					((global::System.Windows.Controls.Primitives.Popup)target).Opened += new System.EventHandler(this.Popup_Opened);
					((global::System.Windows.Controls.Primitives.Popup)target).Closed += new System.EventHandler(this.Popup_Closed);
					break;
				case 3:
					((global::System.Windows.Controls.Button)target).Click += new RoutedEventHandler(this.CancelButton_Click);
					break;
				case 4:
					((global::System.Windows.Controls.Button)target).Click += new RoutedEventHandler(this.OkButton_Click);
					break;
			}
			return;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		static RecurseSubfoldersComboBox()
		{
			RecurseSubfoldersComboBox.RecurseSubfoldersProperty = DependencyProperty.Register("RecurseSubfolders", typeof(bool), typeof(RecurseSubfoldersComboBox), new UIPropertyMetadata((object)true));
			RecurseSubfoldersComboBox.ExcludeMasksProperty = DependencyProperty.Register("ExcludeMasks", typeof(string), typeof(RecurseSubfoldersComboBox), new UIPropertyMetadata((PropertyChangedCallback)null));
			RecurseSubfoldersComboBox.ComboBox_Static_BorderProperty = DependencyProperty.Register("ComboBox_Static_Border", typeof(SolidColorBrush), typeof(RecurseSubfoldersComboBox), new PropertyMetadata((object)new SolidColorBrush(Func.ToColor(0xFFACACACu))));
			RecurseSubfoldersComboBox.ComboBox_Static_GlyphProperty = DependencyProperty.Register("ComboBox_Static_Glyph", typeof(SolidColorBrush), typeof(RecurseSubfoldersComboBox), new PropertyMetadata((object)new SolidColorBrush(Func.ToColor(0xFF606060u))));
			RecurseSubfoldersComboBox.ComboBox_Static_BackgroundProperty = DependencyProperty.Register("ComboBox_Static_Background", typeof(LinearGradientBrush), typeof(RecurseSubfoldersComboBox), new PropertyMetadata((object)new LinearGradientBrush(Func.ToColor(0xFFF0F0F0u), Func.ToColor(0xFFE5E5E5u), new Point(0.0, 1.0), new Point(0.0, 0.0))));
			return;
		}
	}
}
