using System;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Ink;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Effects;
using System.Windows.Media.Media3D;
using System.Windows.Media.TextFormatting;
using System.Windows.Shell;


namespace Utils.Controls {
    /// <summary>
    /// PaperSizePickerComboBox
    /// </summary>
    public partial class PaperSizePickerComboBox : System.Windows.Controls.UserControl, System.ComponentModel.INotifyPropertyChanged {
        
        /// <summary>
        /// Occurs when a property value changes.
        /// </summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        
        /// <summary>
        /// Provides access to the PropertyChanged event handler to derived classes.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName) {
            if ((this.PropertyChanged != null)) {
                this.PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }
        
        /// <summary>
        /// Identifies the PaperSize dependency property.
        /// </summary>
        public static readonly System.Windows.DependencyProperty PaperSizeProperty = System.Windows.DependencyProperty.Register(
                "PaperSize", 
                typeof(Paper.PD), 
                typeof(PaperSizePickerComboBox), 
                new System.Windows.UIPropertyMetadata((System.Windows.PropertyChangedCallback)null));
        
        /// <summary>
        /// Identifies the Unit dependency property.
        /// </summary>
        public static readonly System.Windows.DependencyProperty UnitProperty = System.Windows.DependencyProperty.Register(
                "Unit", 
                typeof(Measurement.Unit), 
                typeof(PaperSizePickerComboBox), 
                new System.Windows.UIPropertyMetadata(Measurement.Unit.MM));
        
        /// <summary>
        /// Identifies the DefaultRbtVisibility dependency property.
        /// </summary>
        public static readonly System.Windows.DependencyProperty DefaultRbtVisibilityProperty = System.Windows.DependencyProperty.Register(
                "DefaultRbtVisibility", 
                typeof(System.Windows.Visibility), 
                typeof(PaperSizePickerComboBox), 
                new System.Windows.UIPropertyMetadata(System.Windows.Visibility.Visible));
        
        /// <summary>
        /// Identifies the ComboBox_Static_Border dependency property.
        /// </summary>
        public static readonly System.Windows.DependencyProperty ComboBox_Static_BorderProperty = System.Windows.DependencyProperty.Register(
                "ComboBox_Static_Border", 
                typeof(System.Windows.Media.SolidColorBrush), 
                typeof(PaperSizePickerComboBox), 
                new System.Windows.PropertyMetadata(new System.Windows.Media.SolidColorBrush(Func.ToColor(4289506476u))));
        
        /// <summary>
        /// Identifies the ComboBox_Static_Glyph dependency property.
        /// </summary>
        public static readonly System.Windows.DependencyProperty ComboBox_Static_GlyphProperty = System.Windows.DependencyProperty.Register(
                "ComboBox_Static_Glyph", 
                typeof(System.Windows.Media.SolidColorBrush), 
                typeof(PaperSizePickerComboBox), 
                new System.Windows.PropertyMetadata(new System.Windows.Media.SolidColorBrush(Func.ToColor(4284506208u))));
        
        /// <summary>
        /// Identifies the ComboBox_Static_Background dependency property.
        /// </summary>
        public static readonly System.Windows.DependencyProperty ComboBox_Static_BackgroundProperty = System.Windows.DependencyProperty.Register(
                "ComboBox_Static_Background", 
                typeof(System.Windows.Media.LinearGradientBrush), 
                typeof(PaperSizePickerComboBox), 
                new System.Windows.PropertyMetadata(new System.Windows.Media.LinearGradientBrush(Func.ToColor(4293980400u), Func.ToColor(4293256677u), new System.Windows.Point(0d, 1d), new System.Windows.Point(0d, 0d))));

        private System.Windows.Controls.TextBox PaperWidth_edt;

        private System.Windows.Controls.TextBox PaperHeight_edt;

        private System.Windows.Controls.RadioButton Default_rbt;

        private System.Windows.Controls.RadioButton Standard_rbt;

        private System.Windows.Controls.RadioButton Custom_rbt;

        private System.Windows.Controls.ComboBox PaperFormats_cbx;

        private System.Windows.Controls.ComboBox Unit_cbx;

        private ComboBoxPickerHelper comboBoxPickerHelper;

        private bool popupAccepted;

        private Paper.PD previousPaperSize;

        /// <summary>
        /// Gets or sets the PaperSize property.  This dependency property
        /// indicates the size of paper to use
        /// </summary>
        public Paper.PD PaperSize {
            get {
                return ((Paper.PD)(this.GetValue(PaperSizeProperty)));
            }
            set {
                this.SetValue(PaperSizeProperty, value);
                if ((value == null)) {
                    return;
                }
                if ((value.format == Paper.Format.Default)) {
                    value.inchX = (value.inchY = decimal.MinusOne);
                }
                else {
                    if (((value.format != Paper.Format.Custom) 
                                && (this.PaperFormats_cbx != null))) {
                        foreach (Paper.PD W in this.PaperFormats_cbx.Items) {
                            if ((W.format == value.format)) {
                                this.PaperFormats_cbx.SelectedValue = W;
                                break;
                            }
                        }
                    }
                }
                this.UpdateSizeText(value);
                this.OnPropertyChanged("");
            }
        }

        /// <summary>
        /// Gets or sets the Unit property.  This dependency property
        /// indicates the unit to use in custom format
        /// </summary>
        public Measurement.Unit Unit {
            get {
                return ((Measurement.Unit)(this.GetValue(UnitProperty)));
            }
            set {
                this.SetValue(UnitProperty, value);
            }
        }

        /// <summary>
        /// Gets or sets the DefaultRbtVisibility property.  This dependency property
        /// indicates whether default paper size radio button is visible
        /// </summary>
        public System.Windows.Visibility DefaultRbtVisibility {
            get {
                return ((System.Windows.Visibility)(this.GetValue(DefaultRbtVisibilityProperty)));
            }
            set {
                this.SetValue(DefaultRbtVisibilityProperty, value);
            }
        }
        
        /// <summary>
        /// PaperSizePickerComboBox constructor
        /// </summary>
        public PaperSizePickerComboBox() {
            this.comboBoxPickerHelper = new ComboBoxPickerHelper();
            this.InitializeComponent();
        }
        
        private void ComboBox_Loaded(object sender, System.Windows.RoutedEventArgs e) {
            this.comboBoxPickerHelper.Attach(this.PaperSizePickerCombo, "Default margins", "Custom margins");
            this.PaperWidth_edt = (this.PaperSizePickerCombo.Template.FindName("PaperSize_edt", this.PaperSizePickerCombo) as System.Windows.Controls.TextBox);
            this.PaperHeight_edt = (this.PaperSizePickerCombo.Template.FindName("PaperSizeRestriced_edt", this.PaperSizePickerCombo) as System.Windows.Controls.TextBox);
            this.Default_rbt = (this.PaperSizePickerCombo.Template.FindName("Default_rbt", this.PaperSizePickerCombo) as System.Windows.Controls.RadioButton);
            this.Standard_rbt = (this.PaperSizePickerCombo.Template.FindName("Standard_rbt", this.PaperSizePickerCombo) as System.Windows.Controls.RadioButton);
            this.Custom_rbt = (this.PaperSizePickerCombo.Template.FindName("Custom_rbt", this.PaperSizePickerCombo) as System.Windows.Controls.RadioButton);
            this.PaperFormats_cbx = (this.PaperSizePickerCombo.Template.FindName("PaperFormats_cbx", this.PaperSizePickerCombo) as System.Windows.Controls.ComboBox);
            this.PaperFormats_cbx.Items.Clear();
            foreach (Paper.PD W in Paper.pd) {
                if ((((int)(W.format)) < 1024)) {
                    this.PaperFormats_cbx.Items.Add(W);
                    if ((W.format == Paper.Format.A4)) {
                        this.PaperFormats_cbx.SelectedValue = W;
                    }
                }
            }
            this.Unit_cbx = (this.PaperSizePickerCombo.Template.FindName("Unit_cbx", this.PaperSizePickerCombo) as System.Windows.Controls.ComboBox);
            this.Unit_cbx.SelectedValue = this.Unit.ToString().ToLowerInvariant();
            this.Unit_cbx.SelectionChanged -= new System.Windows.Controls.SelectionChangedEventHandler(this.Unit_OnSelectionChanged);
            this.Unit_cbx.SelectionChanged += new System.Windows.Controls.SelectionChangedEventHandler(this.Unit_OnSelectionChanged);
            this.PaperSize = this.PaperSize;
        }
        
        /// <summary>
        /// OnApplyTemplate override method
        /// </summary>
        public override void OnApplyTemplate() {
            this.Resources["ComboBox_Static_BorderListBorder"] = this.ComboBox_Static_Border;
            this.Resources["ComboBox_Static_BackgroundListBackground"] = this.ComboBox_Static_Background;
            this.Resources["ComboBox_Static_GlyphListGlyph"] = this.ComboBox_Static_Glyph;
        }
        
        /// <summary>
        /// Gets or sets the Text property.
        /// </summary>
        public string Text {
            get {
                return ((string)(this.GetValue(TextProperty)));
            }
            set {
                this.SetValue(TextProperty, value);
            }
        }
        
        /// <summary>
        /// Identifies the Text dependency property.
        /// </summary>
        public static readonly System.Windows.DependencyProperty TextProperty = System.Windows.DependencyProperty.Register(
                "Text", 
                typeof(string), 
                typeof(PaperSizePickerComboBox), 
                new System.Windows.UIPropertyMetadata(""));
        
        /// <summary>
        /// Gets or sets the ComboBox_Static_Border property.
        /// </summary>
        public System.Windows.Media.SolidColorBrush ComboBox_Static_Border {
            get {
                return ((System.Windows.Media.SolidColorBrush)(this.GetValue(ComboBox_Static_BorderProperty)));
            }
            set {
                this.SetValue(ComboBox_Static_BorderProperty, value);
            }
        }
        
        /// <summary>
        /// Gets or sets the ComboBox_Static_Glyph property.
        /// </summary>
        public System.Windows.Media.SolidColorBrush ComboBox_Static_Glyph {
            get {
                return ((System.Windows.Media.SolidColorBrush)(this.GetValue(ComboBox_Static_GlyphProperty)));
            }
            set {
                this.SetValue(ComboBox_Static_GlyphProperty, value);
            }
        }
        
        /// <summary>
        /// Gets or sets the ComboBox_Static_Background property.
        /// </summary>
        public System.Windows.Media.LinearGradientBrush ComboBox_Static_Background {
            get {
                return ((System.Windows.Media.LinearGradientBrush)(this.GetValue(ComboBox_Static_BackgroundProperty)));
            }
            set {
                this.SetValue(ComboBox_Static_BackgroundProperty, value);
            }
        }

        private void Popup_Opened(object sender, System.EventArgs e) {
            this.popupAccepted = false;
            this.previousPaperSize = this.PaperSize;
        }
        
        private void Popup_Closed(object sender, System.EventArgs e) {
            if (this.popupAccepted) {
                Paper.PD papSize = null;
                if ((this.Default_rbt.IsChecked == true)) {
                    papSize = Paper.GetDefaultPaperForRegion().Clone();
                    papSize.format = Paper.Format.Default;
                }
                else {
                    if ((this.Standard_rbt.IsChecked == true)) {
                        Paper.PD selSize = this.PaperFormats_cbx.SelectedValue as Paper.PD;
                        if ((selSize != null)) {
                            papSize = selSize.Clone();
                        }
                    }
                    else {
                        if ((this.Custom_rbt.IsChecked == true)) {
                            papSize = new Paper.PD(Paper.Format.Custom, PaperSizePickerComboBox.TextToDecimal(this.PaperWidth_edt.Text), PaperSizePickerComboBox.TextToDecimal(this.PaperHeight_edt.Text));
                            if ((this.Unit != Measurement.Unit.Inch)) {
                                papSize.inchX = Measurement.Convert(decimal.Zero, this.Unit, papSize.inchX, Measurement.Unit.Inch);
                                papSize.inchY = Measurement.Convert(decimal.Zero, this.Unit, papSize.inchY, Measurement.Unit.Inch);
                            }
                        }
                    }
                }
                this.PaperSize = papSize;
                return;
            }
            this.PaperSize = this.previousPaperSize;
        }

        private void Popup_CloseOK(object sender, System.Windows.RoutedEventArgs e) {
            this.popupAccepted = true;
            this.PaperSizePickerCombo.IsDropDownOpen = false;
        }

        private void Popup_CloseCancel(object sender, System.Windows.RoutedEventArgs e) {
            this.PaperSizePickerCombo.IsDropDownOpen = false;
        }

        /// <summary>
        /// Gets whether the default paper size is selected
        /// </summary>
        public bool DefaultChecked {
            get {
                Paper.Format format = ((this.PaperSize != null) ? this.PaperSize.format : Paper.Format.Default);
                return (format == Paper.Format.Default);
            }
            set {
            }
        }

        /// <summary>
        /// Gets whether a standard paper size is selected
        /// </summary>
        public bool StandardChecked {
            get {
                Paper.Format format = ((this.PaperSize != null) ? this.PaperSize.format : Paper.Format.Default);
                if ((format != Paper.Format.Default)) {
                    return (format != Paper.Format.Custom);
                }
                return false;
            }
            set {
            }
        }

        /// <summary>
        /// Gets whether a custom paper size is selected
        /// </summary>
        public bool CustomChecked {
            get {
                Paper.Format format = ((this.PaperSize != null) ? this.PaperSize.format : Paper.Format.Default);
                return (format == Paper.Format.Custom);
            }
            set {
            }
        }
        
        private void Button_Cancel_Click(object sender, System.Windows.RoutedEventArgs e) {
            this.PaperSize = new Paper.PD();
        }
        
        private void Standard_rbt_Checked(object sender, System.Windows.RoutedEventArgs e) {
            if ((this.PaperFormats_cbx.SelectedValue != null)) {
                this.PaperSize = ((Paper.PD)(this.PaperFormats_cbx.SelectedValue));
            }
        }
        
        private void Custom_rbt_Checked(object sender, System.Windows.RoutedEventArgs e) {
            decimal width = PaperSizePickerComboBox.TextToDecimal(this.PaperWidth_edt.Text);
            decimal height = PaperSizePickerComboBox.TextToDecimal(this.PaperHeight_edt.Text);
            if ((this.Unit != Measurement.Unit.Inch)) {
                width = Measurement.Convert(decimal.Zero, this.Unit, width, Measurement.Unit.Inch);
                height = Measurement.Convert(decimal.Zero, this.Unit, height, Measurement.Unit.Inch);
            }
            this.PaperSize = new Paper.PD() {
                    format = Paper.Format.Custom, 
                    inchX = width, 
                    inchY = height, 
                    name = ""
            };
        }
        
        private void PaperSizeCombo_OnSelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e) {
            System.Windows.Controls.ComboBox comboBox = sender as System.Windows.Controls.ComboBox;
            if ((comboBox != null)) {
                Paper.PD paperSize = comboBox.SelectedValue as Paper.PD;
                if ((paperSize != null)) {
                    this.UpdateSizeText(paperSize);
                }
            }
        }
        
        private void UpdateSizeText(Paper.PD paperSize) {
            if (((this.PaperWidth_edt == null) 
                        || (this.PaperHeight_edt == null) 
                        || (paperSize == null))) {
                return;
            }
            if ((paperSize.format == Paper.Format.Default)) {
                this.PaperWidth_edt.Text = "—";
                this.PaperHeight_edt.Text = "—";
            }
            else {
                this.PaperWidth_edt.Text = (Measurement.Convert(decimal.Zero, Measurement.Unit.Inch, paperSize.inchX, this.Unit).ToString(".#").Replace(',', '.') + (" " + this.Unit.ToString().ToLowerInvariant()));
                this.PaperHeight_edt.Text = (Measurement.Convert(decimal.Zero, Measurement.Unit.Inch, paperSize.inchY, this.Unit).ToString(".#").Replace(',', '.') + (" " + this.Unit.ToString().ToLowerInvariant()));
            }
        }
        
        private void Unit_OnSelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e) {
            System.Windows.Controls.ComboBox comboBox = sender as System.Windows.Controls.ComboBox;
            if ((comboBox != null)) {
                string strValue = comboBox.SelectedValue as string;
                Measurement.Unit unit;
                if (((strValue != null) 
                            && Enum.TryParse(strValue, true, out unit))) {
                    this.Unit = unit;
                    this.UpdateSizeText(this.PaperSize);
                }
            }
        }
        
        /// <summary>
        /// Converts text to real
        /// </summary>
        internal static decimal TextToDecimal(string str) {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            foreach (char c in str) {
                if (char.IsNumber(c)) {
                    sb.Append(c);
                }
                else {
                    if (((c == ',') 
                                || (c == '.'))) {
                        sb.Append('.');
                    }
                }
            }
            decimal value;
            decimal.TryParse(sb.ToString(), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, out value);
            return value;
        }
    }
}
