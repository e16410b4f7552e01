/*
 * Implements a combo-box-style editor for watermark settings, whose drop-down holds editors for
 * text, font, colour, alignment, offset and rotation. Every setting is a dependency property on
 * the control. Loaded finds the template's editors and fills the alignment lists. Opening the
 * drop-down snapshots every property into the old* fields. Closing either commits the combo-box
 * and rotation-editor values, if Apply set IsValuesChanged first, or restores all snapshots. The
 * macros button opens a lazily built context menu whose items insert escaped macro names at the
 * text box caret.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.ComponentModel;
using System.Collections.Generic;

namespace Utils.Controls
{
	/// <summary>
	/// Logique d'interaction pour WatermarkPickerComboBox.xaml
	/// </summary>
	public partial class WatermarkPickerComboBox : UserControl, INotifyPropertyChanged
	{
		public event PropertyChangedEventHandler PropertyChanged;
		/// <summary>
		/// Raises PropertyChanged for the given name; an empty name is passed on
		/// close-without-apply to signal every property as changed.
		/// </summary>
		protected virtual void OnPropertyChanged(string propertyName)
		{
			if(this.PropertyChanged != null)
			{
				this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
			}
		}

		/// <summary>
		/// Each registration's metadata supplies the default a new control shows, e.g. Arial at
		/// size 12, unrotated, with zero offsets.
		/// </summary>
		public static readonly DependencyProperty TextProperty = DependencyProperty.Register("Text", typeof(string), typeof(WatermarkPickerComboBox), new UIPropertyMetadata(string.Empty));
		public static readonly DependencyProperty FamilyProperty = DependencyProperty.Register("Family", typeof(string), typeof(WatermarkPickerComboBox), new UIPropertyMetadata("Arial"));
		public static readonly DependencyProperty SizeProperty = DependencyProperty.Register("Size", typeof(int), typeof(WatermarkPickerComboBox), new UIPropertyMetadata(12));
		public static readonly DependencyProperty BoldProperty = DependencyProperty.Register("Bold", typeof(bool), typeof(WatermarkPickerComboBox), new UIPropertyMetadata(false));
		public static readonly DependencyProperty ItalicProperty = DependencyProperty.Register("Italic", typeof(bool), typeof(WatermarkPickerComboBox), new UIPropertyMetadata(false));
		public static readonly DependencyProperty UnderlineProperty = DependencyProperty.Register("Underline", typeof(bool), typeof(WatermarkPickerComboBox), new UIPropertyMetadata(false));
		public static readonly DependencyProperty TextColorProperty = DependencyProperty.Register("TextColor", typeof(SolidColorBrush), typeof(WatermarkPickerComboBox), new UIPropertyMetadata(new SolidColorBrush(Func.ToColor(0xFF000000))));
		/// <summary>
		/// Both alignment axes default to Position.super; Loaded and PickerPopup_Opened select the
		/// matching combo-box entry from its integer value.
		/// </summary>
		public static readonly DependencyProperty AlignXProperty = DependencyProperty.Register("AlignX", typeof(Position), typeof(WatermarkPickerComboBox), new UIPropertyMetadata(Position.super));
		public static readonly DependencyProperty AlignYProperty = DependencyProperty.Register("AlignY", typeof(Position), typeof(WatermarkPickerComboBox), new UIPropertyMetadata(Position.super));
		public static readonly DependencyProperty OffsetXProperty = DependencyProperty.Register("OffsetX", typeof(int), typeof(WatermarkPickerComboBox), new UIPropertyMetadata(0));
		public static readonly DependencyProperty OffsetYProperty = DependencyProperty.Register("OffsetY", typeof(int), typeof(WatermarkPickerComboBox), new UIPropertyMetadata(0));
		public static readonly DependencyProperty IgnoreHardMarginsOnPageProperty = DependencyProperty.Register("IgnoreHardMarginsOnPage", typeof(bool), typeof(WatermarkPickerComboBox), new UIPropertyMetadata(false));
		public static readonly DependencyProperty RotationAngleProperty = DependencyProperty.Register("RotationAngle", typeof(int), typeof(WatermarkPickerComboBox), new UIPropertyMetadata(0));

		public string Text { get { return (string)this.GetValue(TextProperty); } set { this.SetValue(TextProperty, value); } }
		public string Family { get { return (string)this.GetValue(FamilyProperty); } set { this.SetValue(FamilyProperty, value); } }
		public int Size { get { return (int)this.GetValue(SizeProperty); } set { this.SetValue(SizeProperty, value); } }
		public bool Bold { get { return (bool)this.GetValue(BoldProperty); } set { this.SetValue(BoldProperty, value); } }
		public bool Italic { get { return (bool)this.GetValue(ItalicProperty); } set { this.SetValue(ItalicProperty, value); } }
		public bool Underline { get { return (bool)this.GetValue(UnderlineProperty); } set { this.SetValue(UnderlineProperty, value); } }
		public SolidColorBrush TextColor { get { return (SolidColorBrush)this.GetValue(TextColorProperty); } set { this.SetValue(TextColorProperty, value); } }
		public Position AlignX { get { return (Position)this.GetValue(AlignXProperty); } set { this.SetValue(AlignXProperty, value); } }
		public Position AlignY { get { return (Position)this.GetValue(AlignYProperty); } set { this.SetValue(AlignYProperty, value); } }
		public int OffsetX { get { return (int)this.GetValue(OffsetXProperty); } set { this.SetValue(OffsetXProperty, value); } }
		public int OffsetY { get { return (int)this.GetValue(OffsetYProperty); } set { this.SetValue(OffsetYProperty, value); } }
		public bool IgnoreHardMarginsOnPage { get { return (bool)this.GetValue(IgnoreHardMarginsOnPageProperty); } set { this.SetValue(IgnoreHardMarginsOnPageProperty, value); } }
		public int RotationAngle { get { return (int)this.GetValue(RotationAngleProperty); } set { this.SetValue(RotationAngleProperty, value); } }
		/// <summary>
		/// Helper attached to the combo box's PART_Popup in Loaded; it is created before
		/// InitializeComponent runs.
		/// </summary>
		ComboBoxPickerHelper PickerHelper;

		public WatermarkPickerComboBox()
		{
			PickerHelper = new ComboBoxPickerHelper();
			InitializeComponent();
		}

		/// <summary>
		/// Editors found by name inside WatermarkPickerCombo's template; they stay null until
		/// Loaded has run, so the popup handlers depend on Loaded having run first.
		/// </summary>
		ComboBox AlignX_cbx;
		ComboBox AlignY_cbx;
		TextBox OffsetX_edt;
		TextBox OffsetY_edt;
		TextBox Text_edt;
		DecimalUpDown RotationAngle_edt;
		/// <summary>
		/// The template parts exist only once the template is applied, so they are looked up in
		/// Loaded and not in the constructor.
		/// </summary>
		void WatermarkPicker_Loaded(object sender, RoutedEventArgs e)
		{
			this.PickerHelper.Attach(this.WatermarkPickerCombo, "PART_Popup", "");

			this.AlignX_cbx = this.WatermarkPickerCombo.Template.FindName("PART_AlignX", this.WatermarkPickerCombo) as ComboBox;
			this.AlignY_cbx = this.WatermarkPickerCombo.Template.FindName("PART_AlignY", this.WatermarkPickerCombo) as ComboBox;
			this.OffsetX_edt = this.WatermarkPickerCombo.Template.FindName("PART_OffsetX", this.WatermarkPickerCombo) as TextBox;
			this.OffsetY_edt = this.WatermarkPickerCombo.Template.FindName("PART_OffsetY", this.WatermarkPickerCombo) as TextBox;
			this.Text_edt = this.WatermarkPickerCombo.Template.FindName("PART_Text", this.WatermarkPickerCombo) as TextBox;
			this.RotationAngle_edt = this.WatermarkPickerCombo.Template.FindName("PART_RotateAngle", this.WatermarkPickerCombo) as DecimalUpDown;
			// Pushes the current RotationAngle into the up-down editor, which is not written back
			// until an applied close.
			this.RotationAngle_edt.Value = this.RotationAngle;

			// Loaded runs again after the control is unloaded and loaded, so the lists are refilled,
			// not extended.
			this.AlignX_cbx.Items.Clear();
			// Each tuple gives the localized label (Item1) and the value kept in Tag (Item2).
			LocalizedEnums.GetNamesOf_HorizontalPosition().ForEach(position => { this.AlignX_cbx.Items.Add(new ComboBoxItem() { Content = position.Item1, Tag = position.Item2 }); });
			// Selection is by value, cast to int, so the entry whose value equals the current
			// AlignX is highlighted.
			this.AlignX_cbx.SelectedValue = (int)this.AlignX;

			this.AlignY_cbx.Items.Clear();
			LocalizedEnums.GetNamesOf_VerticalPosition().ForEach(position => { this.AlignY_cbx.Items.Add(new ComboBoxItem() { Content = position.Item1, Tag = position.Item2 }); });
			this.AlignY_cbx.SelectedValue = (int)this.AlignY;
		}

		public override void OnApplyTemplate()
		{
			// Copies the three brush properties into the control's resources under the same keys,
			// so template resources looking up these keys get the values set on this control.
			this.Resources["ComboBox_Static_Border"] = this.ComboBox_Static_Border;
			this.Resources["ComboBox_Static_Background"] = this.ComboBox_Static_Background;
			this.Resources["ComboBox_Static_Glyph"] = this.ComboBox_Static_Glyph;
		}

		public SolidColorBrush ComboBox_Static_Border { get { return (SolidColorBrush)this.GetValue(ComboBox_Static_BorderProperty); } set { this.SetValue(ComboBox_Static_BorderProperty, value); } }
		public SolidColorBrush ComboBox_Static_Glyph { get { return (SolidColorBrush)this.GetValue(ComboBox_Static_GlyphProperty); } set { this.SetValue(ComboBox_Static_GlyphProperty, value); } }
		public LinearGradientBrush ComboBox_Static_Background { get { return (LinearGradientBrush)this.GetValue(ComboBox_Static_BackgroundProperty); } set { this.SetValue(ComboBox_Static_BackgroundProperty, value); } }
		public static readonly DependencyProperty ComboBox_Static_BorderProperty = DependencyProperty.Register("ComboBox_Static_Border", typeof(SolidColorBrush), typeof(WatermarkPickerComboBox), new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xFFACACAC))));
		public static readonly DependencyProperty ComboBox_Static_GlyphProperty = DependencyProperty.Register("ComboBox_Static_Glyph", typeof(SolidColorBrush), typeof(WatermarkPickerComboBox), new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xFF606060))));
		/// <summary>
		/// Default background runs from 0xFFF0F0F0 at the bottom (0,1) to 0xFFE5E5E5 at the top
		/// (0,0).
		/// </summary>
		public static readonly DependencyProperty ComboBox_Static_BackgroundProperty = DependencyProperty.Register("ComboBox_Static_Background", typeof(LinearGradientBrush), typeof(WatermarkPickerComboBox), new PropertyMetadata(new LinearGradientBrush(Func.ToColor(0xFFF0F0F0), Func.ToColor(0xFFE5E5E5), new Point(0.0, 1.0), new Point(0.0, 0.0))));

		void PickerPopup_Opened(object sender, EventArgs e)
		{
			// When hosted in a PropertyGrid, the text box is capped to the third column's width
			// plus a vertical scrollbar width. For example, a 200-pixel column and a 17-pixel
			// scrollbar give a MaxWidth of 217.
			var grid = Func.FindVisualAncestor(this, x => x is PropertyGrid) as PropertyGrid;
			if(grid != null && grid.DataGrid.Columns.Count >= 3)
			{
				this.Text_edt.MaxWidth = grid.DataGrid.Columns[2].ActualWidth + SystemParameters.VerticalScrollBarWidth;
			}

			// Clearing the flag on every open means only an Apply click during this open can
			// commit. The snapshot below is what a cancel or outside click restores.
			this.IsValuesChanged = false;
			oldValue = this.Text;
			oldAlignX = this.AlignX;
			oldAlignY = this.AlignY;
			oldOffsetX = this.OffsetX;
			oldOffsetY = this.OffsetY;
			oldRotationAngle = this.RotationAngle;
			oldIgnoreHardMarginsOnPage = this.IgnoreHardMarginsOnPage;
			oldFamily = this.Family;
			oldSize = this.Size;
			oldBold = this.Bold;
			oldItalic = this.Italic;
			oldUnderline = this.Underline;
			oldTextColor = this.TextColor;
			// Resyncs the rotation and alignment editors, which may hold leftovers from a previous
			// cancelled session.
			this.RotationAngle_edt.Value = this.RotationAngle;
			this.AlignX_cbx.SelectedValue = (int)this.AlignX;
			this.AlignY_cbx.SelectedValue = (int)this.AlignY;
		}

		/// <summary>
		/// Set only by the Apply button; read and acted on when the popup closes.
		/// </summary>
		bool IsValuesChanged;
		string oldValue;
		string oldFamily;
		int oldSize;
		bool oldBold;
		bool oldItalic;
		bool oldUnderline;
		SolidColorBrush oldTextColor;
		Position oldAlignX;
		Position oldAlignY;
		int oldOffsetX;
		int oldOffsetY;
		int oldRotationAngle;
		bool oldIgnoreHardMarginsOnPage;
		void PickerPopup_Closed(object sender, EventArgs e)
		{
			// Applied close: alignment and rotation are copied from their editors here. The other
			// properties are not written in this branch, so they keep whatever values they hold at
			// close.
			if(this.IsValuesChanged == true)
			{
				// SelectedValue is cast straight to Position, so an alignment list with no
				// selection would fail here.
				this.AlignX = (Position)this.AlignX_cbx.SelectedValue;
				this.AlignY = (Position)this.AlignY_cbx.SelectedValue;
				this.RotationAngle = (int)this.RotationAngle_edt.Value;
			}
			else
			{
				// Cancelled or dismissed close: every property is restored from the snapshot taken
				// in PickerPopup_Opened.
				this.Text = oldValue;
				this.AlignX = oldAlignX;
				this.AlignY = oldAlignY;
				this.OffsetX = oldOffsetX;
				this.OffsetY = oldOffsetY;
				this.RotationAngle = oldRotationAngle;
				this.IgnoreHardMarginsOnPage = oldIgnoreHardMarginsOnPage;
				this.Family = oldFamily;
				this.Size = oldSize;
				this.Bold = oldBold;
				this.Italic = oldItalic;
				this.Underline = oldUnderline;
				this.TextColor = oldTextColor;
				// The empty property name tells listeners that all properties may have changed, so
				// they re-read all values after the restore.
				this.OnPropertyChanged("");
			}
		}

		void PopupApply_btn_Click(object sender, RoutedEventArgs e)
		{
			// The flag must be set before the drop-down is closed, because closing runs
			// PickerPopup_Closed, which reads it.
			this.IsValuesChanged = true;
			this.WatermarkPickerCombo.IsDropDownOpen = false;
		}

		void PopupCancel_btn_Click(object sender, RoutedEventArgs e)
		{
			// Closing without setting the flag makes PickerPopup_Closed take the restore branch.
			this.WatermarkPickerCombo.IsDropDownOpen = false;
		}

		void Macros_btn_Click(object sender, RoutedEventArgs e)
		{
			var btn = sender as Button;
			// A click while the menu is already open does nothing; ContextMenu is used without a
			// null check, so the button must have one.
			if(btn != null && btn.ContextMenu.IsOpen == false)
			{
				// Items are built only on the first click; later clicks reuse the menu.
				if(btn.ContextMenu.Items.Count == 0)
				{
					foreach(var t in new List<Tuple<string, string>>
					{
						new Tuple<string, string>(Macros.CURRENT_DATE, WatermarkPickerComboBoxResources.CURRENT_DATE),
						new Tuple<string, string>(Macros.CURRENT_TIME, WatermarkPickerComboBoxResources.CURRENT_TIME),
						new Tuple<string, string>(Macros.INPUT_FILE_PATH, WatermarkPickerComboBoxResources.INPUT_FILE_PATH),
						new Tuple<string, string>(Macros.INPUT_FILE_NAME_WITHOUT_EXT, WatermarkPickerComboBoxResources.INPUT_FILE_NAME_WITHOUT_EXT),
						new Tuple<string, string>(Macros.INPUT_FILE_EXT, WatermarkPickerComboBoxResources.INPUT_FILE_EXT),
						new Tuple<string, string>(Macros.INPUT_FILE_DATE_CREATED, WatermarkPickerComboBoxResources.INPUT_FILE_DATE_CREATED),
						new Tuple<string, string>(Macros.INPUT_FILE_DATE_MODIFIED, WatermarkPickerComboBoxResources.INPUT_FILE_DATE_MODIFIED),
						new Tuple<string, string>(Macros.INPUT_FILE_DATE_ACCESSED, WatermarkPickerComboBoxResources.INPUT_FILE_DATE_ACCESSED),
						new Tuple<string, string>(Macros.PAGE_INDEX, WatermarkPickerComboBoxResources.PAGE_INDEX),
						new Tuple<string, string>(Macros.PAGE_COUNT, WatermarkPickerComboBoxResources.PAGE_COUNT),
						new Tuple<string, string>(Macros.PAGE_FORMAT, WatermarkPickerComboBoxResources.PAGE_FORMAT),
						new Tuple<string, string>("-", ""),
						new Tuple<string, string>(Macros.INPUT_FILE_NAME, WatermarkPickerComboBoxResources.INPUT_FILE_NAME),
						new Tuple<string, string>("-", ""),
						new Tuple<string, string>(Macros.PAGE_COUNT_PHYSICAL, WatermarkPickerComboBoxResources.PAGE_COUNT_PHYSICAL),
					})
					{
						// Entries whose Item1 is "-" become separators; others become items
						// labelled with the localized text and tagged with the macro name.
						if(t.Item1 == "-")
						{
							btn.ContextMenu.Items.Add(new Separator());
						}
						else
						{
							var mi = new MenuItem() { Header = t.Item2, Tag = t.Item1 };
							mi.Click += Macros_Insert_btn_Click;
							btn.ContextMenu.Items.Add(mi);
						}
					}
				}

				// The left click is marked handled, then a right-button release on this button is
				// fed through the input manager so that WPF opens the button's context menu as it
				// would after a right click.
				e.Handled = true;

				var me = new System.Windows.Input.MouseButtonEventArgs(System.Windows.Input.Mouse.PrimaryDevice, Environment.TickCount, System.Windows.Input.MouseButton.Right);
				me.RoutedEvent = System.Windows.Input.Mouse.MouseUpEvent;
				me.Source = sender;
				System.Windows.Input.InputManager.Current.ProcessInput(me);
			}
		}

		void Macros_Insert_btn_Click(object sender, RoutedEventArgs e)
		{
			var mi = sender as MenuItem;
			if(mi != null)
			{
				// Inserts the macro name wrapped in Macros.Escape on both sides at the caret. With
				// text "Page " and the caret at 5, the PAGE_INDEX item appends the escaped macro
				// after "Page ".
				this.Text_edt.Text = this.Text_edt.Text.Insert(this.Text_edt.CaretIndex, Macros.Escape + (string)mi.Tag + Macros.Escape);
			}
		}
	}
}
