/*
 * A user control wraps a combo box whose drop-down edits two bindable settings, a
 * recurse-subfolders flag and an exclude-mask string, with OK/Cancel behaviour. When the popup
 * opens, the current values are saved and the accepted flag is cleared. OK sets the flag and
 * closes the drop-down. Any other close, including Cancel, makes Popup_Closed restore the saved
 * values. Three brush dependency properties supply colours; OnApplyTemplate copies their current
 * values into the control's Resources under the keys the template looks up.
 */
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

	public partial class RecurseSubfoldersComboBox : UserControl, INotifyPropertyChanged
	{
		public event PropertyChangedEventHandler PropertyChanged;

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected virtual void OnPropertyChanged(string propertyName)
		{
			this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}

		/// <summary>
		/// Registered in the static constructor with a default of true.
		/// </summary>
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

		/// <summary>
		/// Registered with no default value, so it reads null until something sets it.
		/// </summary>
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
			// The helper is assigned before InitializeComponent, so the field is already set when
			// any handler wired by the markup runs.
			ComboBoxPickerHelper helper = new ComboBoxPickerHelper();
			this.pickerHelper = helper;

			this.InitializeComponent();
			return;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void RecurseSubfoldersCombo_Loaded(object sender, RoutedEventArgs e)
		{
			// Attached once the named combo has loaded, passing empty strings for both text
			// arguments.
			this.pickerHelper.Attach(this.RecurseSubfoldersCombo, "", "");
			return;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public override void OnApplyTemplate()
		{
			// Copies the brush instances current at this moment; a later change to one of these
			// properties does not replace the resource entry.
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
			// Takes a snapshot at each opening, so a cancelled edit reverts only to the state at
			// the start of that session.
			this.accepted = false;
			this.savedRecurseSubfolders = this.RecurseSubfolders;
			this.savedExcludeMasks = this.ExcludeMasks;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void Popup_Closed(object sender, EventArgs e)
		{
			// Example: the popup opens with RecurseSubfolders true and the user clears it, then
			// presses Cancel or clicks away. accepted is still false, so the value reverts to
			// true.
			if (!this.accepted)
			{
				this.RecurseSubfolders = savedRecurseSubfolders;
				this.ExcludeMasks = savedExcludeMasks;
			}
		}

		private bool accepted;

		private bool savedRecurseSubfolders;

		private string savedExcludeMasks;

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void OkButton_Click(object sender, RoutedEventArgs e)
		{
			// The flag is set before the drop-down is closed, so the Popup_Closed triggered by the
			// close sees it and keeps the edits.
			this.accepted = true;
			this.RecurseSubfoldersCombo.IsDropDownOpen = false;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		private void CancelButton_Click(object sender, RoutedEventArgs e)
		{
			// accepted stays false from Popup_Opened, so the close leads Popup_Closed to restore
			// the saved values.
			this.RecurseSubfoldersCombo.IsDropDownOpen = false;
			return;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		static RecurseSubfoldersComboBox()
		{
			RecurseSubfoldersComboBox.RecurseSubfoldersProperty = DependencyProperty.Register("RecurseSubfolders", typeof(bool), typeof(RecurseSubfoldersComboBox), new UIPropertyMetadata((object)true));
			RecurseSubfoldersComboBox.ExcludeMasksProperty = DependencyProperty.Register("ExcludeMasks", typeof(string), typeof(RecurseSubfoldersComboBox), new UIPropertyMetadata((PropertyChangedCallback)null));
			// Default brushes built from packed colour values; each instance is shared by every
			// control that has not set its own.
			RecurseSubfoldersComboBox.ComboBox_Static_BorderProperty = DependencyProperty.Register("ComboBox_Static_Border", typeof(SolidColorBrush), typeof(RecurseSubfoldersComboBox), new PropertyMetadata((object)new SolidColorBrush(Func.ToColor(0xFFACACACu))));
			RecurseSubfoldersComboBox.ComboBox_Static_GlyphProperty = DependencyProperty.Register("ComboBox_Static_Glyph", typeof(SolidColorBrush), typeof(RecurseSubfoldersComboBox), new PropertyMetadata((object)new SolidColorBrush(Func.ToColor(0xFF606060u))));
			RecurseSubfoldersComboBox.ComboBox_Static_BackgroundProperty = DependencyProperty.Register("ComboBox_Static_Background", typeof(LinearGradientBrush), typeof(RecurseSubfoldersComboBox), new PropertyMetadata((object)new LinearGradientBrush(Func.ToColor(0xFFF0F0F0u), Func.ToColor(0xFFE5E5E5u), new Point(0.0, 1.0), new Point(0.0, 0.0))));
			return;
		}
	}
}
