#pragma warning disable 1591

namespace Utils.Controls {
    using System;
    using System.Diagnostics;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Input;
    using System.Windows.Media;
    using System.Windows.Shapes;
    using System.ComponentModel;
    
    
    public partial class ColorPickerComboBox : System.Windows.Controls.UserControl, System.ComponentModel.INotifyPropertyChanged {

        /// <summary>
        /// Creates new instance of ColorPickerComboBox
        /// </summary>
        public ColorPickerComboBox() {
            helper = new Utils.Controls.ComboBoxPickerHelper();
            
            colors = new uint[]
                {
                    0xffff8080,
                    0xffffff80,
                    0xff80ff80,
                    0xff00ff80,
                    0xff80ffff,
                    0xff0080ff,
                    0xffff80c0,
                    0xffff80ff,
                    0xffff0000,
                    0xffffff00,
                    0xff80ff00,
                    0xff00ff40,
                    0xff00ffff,
                    0xff0080c0,
                    0xff8080c0,
                    0xffff00ff,
                    0xff804040,
                    0xffff8040,
                    0xff00ff00,
                    0xff008080,
                    0xff004080,
                    0xff8080ff,
                    0xff800040,
                    0xffff0080,
                    0xff800000,
                    0xffff8000,
                    0xff008000,
                    0xff008040,
                    0xff0000ff,
                    0xff0000a0,
                    0xff800080,
                    0xff8000ff,
                    0xff400000,
                    0xff804000,
                    0xff004000,
                    0xff004040,
                    0xff000080,
                    0xff000040,
                    0xff400040,
                    0xff400080,
                    0xff000000,
                    0xff808000,
                    0xff808040,
                    0xff808080,
                    0xff408080,
                    0xffc0c0c0,
                    0xff400040,
                    0xffffffff
                };
            this.InitializeComponent();
        }

        private void Combo_OnLoaded(object sender, System.Windows.RoutedEventArgs e) {
            helper.Attach( ColorPickerCombo, "SwatchesGrid", "CustomColorsGrid" );
            swatchesGrid = ColorPickerCombo.Template.FindName( "SwatchesGrid", ColorPickerCombo ) as Grid;
            customColorsGrid = ColorPickerCombo.Template.FindName( "CustomColorsGrid", ColorPickerCombo ) as Grid;
            SelectedColor_rct = ColorPickerCombo.Template.FindName( "SelectedColor_rct", ColorPickerCombo ) as Rectangle;
            if( swatchesGrid == null ) {
                return;
            }
            if( swatchesGrid.ColumnDefinitions.IsEmpty() ) {
                for( var i = 0 ; i < 8 ; i++ ) {
                    swatchesGrid.ColumnDefinitions.Add( new ColumnDefinition() { Width = new GridLength( 19d ) } );
                }

                for( var i = 0 ; i < 6 ; i++ ) {
                    swatchesGrid.RowDefinitions.Add( new RowDefinition() {Height = new GridLength( 19d )} );
                }

                var borderColor = ColorPickerCombo.Resources["tmpBrsh_ColorSwathBorderNormalState"] as SolidColorBrush;
                var color = 0;
                for( var j = 0 ; j < 6 ; j++ ) {
                    for( var i = 0 ; i < 8 ; i++ ) {
                        var rect = new Rectangle() {
                            Fill = new SolidColorBrush( color >= colors.Length ? Func.ToColor(0xff000000) : Func.ToColor(colors[color])),
                            Stroke = borderColor,
                            Height = 16d,
                            Width = 16d,
                            Margin = new Thickness( 3d, 3d, 0, 0)
                        };
                        rect.PreviewMouseDown += new MouseButtonEventHandler( ptrColor_PreviewMouseDown );
                        Grid.SetRow( rect, j );
                        Grid.SetColumn( rect, i );

                        swatchesGrid.Children.Add( rect );

                        color++;

                    }

                }

            }

            CurrColorSelectedInSwath();
        }
        
        public override void OnApplyTemplate() {
            Resources["ComboBox_Static_BorderBrush"] = ComboBox_Static_Border;
            Resources["ComboBox_Static_Background"] = ComboBox_Static_Background;
            Resources["ComboBox_Static_GlyphBrush"] = ComboBox_Static_Glyph;

        }
        /// <summary>
        /// Selected Color
        /// </summary>
        public System.Windows.Media.Color SelectedColor {
            get {
                return (System.Windows.Media.Color)(this.GetValue(SelectedColorProperty));
            }
            set {
                this.SetValue(SelectedColorProperty, value);
            }
        }
        
        /// <summary>
        /// Selected Color Brush
        /// </summary>
        public System.Windows.Media.SolidColorBrush ColorBrush {
            get {
                return (System.Windows.Media.SolidColorBrush)(this.GetValue(ColorBrushProperty));
            }
            set {
                this.SetValue(ColorBrushProperty, value);
            }
        }
        
        private static void OnColorValuePropertyChanged( DependencyObject d, DependencyPropertyChangedEventArgs e ) {
            var cpcb = d as ColorPickerComboBox;
            if( cpcb != null && e.NewValue is byte ) {
                cpcb.ColorBrush = new SolidColorBrush( Color.FromArgb( cpcb.Alpha, cpcb.Red, cpcb.Green, cpcb.Blue ) );
                cpcb.OnPropertyChanged();
            }
        }
        
        /// <summary>
        /// Selected Color's Red Component
        /// </summary>
        public byte Red {
            get {
                return (byte)(this.GetValue(RedProperty));
            }
            set {
                this.SetValue(RedProperty, value);
            }
        }
        
        /// <summary>
        /// Selected Color's Green Component
        /// </summary>
        public byte Green {
            get {
                return (byte)(this.GetValue(GreenProperty));
            }
            set {
                this.SetValue(GreenProperty, value);
            }
        }
        
        /// <summary>
        /// Selected Color's Blue Component
        /// </summary>
        public byte Blue {
            get {
                return (byte)(this.GetValue(BlueProperty));
            }
            set {
                this.SetValue(BlueProperty, value);
            }
        }
        
        /// <summary>
        /// Selected Color's Alpha Component
        /// </summary>
        public byte Alpha {
            get {
                return (byte)(this.GetValue(AlphaProperty));
            }
            set {
                this.SetValue(AlphaProperty, value);
            }
        }
        
        /// <summary>
        /// Selected Color's Hexidecimal AARRGGBB string
        /// </summary>
        public string HexColor {
            get {
                return (string)(this.GetValue(HexColorProperty));
            }
            set {
                this.SetValue(HexColorProperty, value);
            }
        }
        
        /// <summary>
        /// When Visible shows Ok and Cancel Buttons
        /// </summary>
        public System.Windows.Visibility ButtonBarVisibility {
            get {
                return (System.Windows.Visibility)(this.GetValue(ButtonBarVisibilityProperty));
            }
            set {
                this.SetValue(ButtonBarVisibilityProperty, value);
            }
        }
        
        public System.Windows.Media.SolidColorBrush ComboBox_Static_Border {
            get {
                return (System.Windows.Media.SolidColorBrush)(this.GetValue(ComboBox_Static_BorderProperty));
            }
            set {
                this.SetValue(ComboBox_Static_BorderProperty, value);
            }
        }
        
        public System.Windows.Media.SolidColorBrush ComboBox_Static_Glyph {
            get {
                return (System.Windows.Media.SolidColorBrush)(this.GetValue(ComboBox_Static_GlyphProperty));
            }
            set {
                this.SetValue(ComboBox_Static_GlyphProperty, value);
            }
        }
        
        public System.Windows.Media.LinearGradientBrush ComboBox_Static_Background {
            get {
                return (System.Windows.Media.LinearGradientBrush)(this.GetValue(ComboBox_Static_BackgroundProperty));
            }
            set {
                this.SetValue(ComboBox_Static_BackgroundProperty, value);
            }
        }
        
        private void ControlOpened(object sender, System.EventArgs e) {
            doSomething = false;
            initialColor = SelectedColor;
            if( ButtonBarVisibility != Visibility.Visible ) {
                doSomething = true;
                customColorsGrid.RowDefinitions[1].Height = new GridLength( 0d );
            }
            
        } 
        
        private void ControlClosed(object sender, System.EventArgs e) {
            if( doSomething ) {
                SelectedColor = Color.FromArgb( this.Alpha, this.Red, this.Green, this.Blue );
                ColorBrush = new SolidColorBrush( SelectedColor );
            }
            else {
                SelectedColor = initialColor;
                CurrColorSelectedInSwath();
                
            }
            
        }
        
        private void btnOk_Click(object sender, System.Windows.RoutedEventArgs e) {
            doSomething = true;
            ColorPickerCombo.IsDropDownOpen = false;
        }
        
        private void btnCancel_Click(object sender, System.Windows.RoutedEventArgs e) {
            ColorPickerCombo.IsDropDownOpen = false;
        }

        private void ptrColor_PreviewMouseDown(object sender, MouseButtonEventArgs e) {
            var border = sender as Rectangle;
            if( border != null ) {
                var ci = Func.ToUint(((SolidColorBrush)border.Fill).Color);
                this.Red = ci.GetRed();
                this.Green = ci.GetGreen();
                this.Blue = ci.GetBlue();
                this.Alpha = ci.GetAlpha();
                if( ButtonBarVisibility != Visibility.Visible ) {
                    doSomething = true;
                    ColorPickerCombo.IsDropDownOpen = false;
                }
            }
        }

        private void CurrColorSelectedInSwath() {
            var colorInt = Func.ToUint(SelectedColor);
            this.Red = colorInt.GetRed();
            this.Green = colorInt.GetGreen();
            this.Blue = colorInt.GetBlue();
            this.Alpha = colorInt.GetAlpha();
        }

        #region registerComvertor

        /// <summary>
        /// SelectedColor Dependency Property
        /// </summary>
        public static readonly DependencyProperty SelectedColorProperty =
                DependencyProperty.Register("SelectedColor", typeof(Color), typeof(ColorPickerComboBox),
                        new UIPropertyMetadata(Func.ToColor(0xff000000)));
        
        /// <summary>
        /// ColorBrush Dependency Property
        /// </summary>
        public static readonly DependencyProperty ColorBrushProperty =
                DependencyProperty.Register("ColorBrush", typeof(SolidColorBrush), typeof(ColorPickerComboBox),
                        new UIPropertyMetadata(new SolidColorBrush(Func.ToColor(0xff000000))));
        
        /// <summary>
        /// Red Dependency Property
        /// </summary>
        public static readonly DependencyProperty RedProperty =
                DependencyProperty.Register("Red", typeof(byte), typeof(ColorPickerComboBox),
                        new UIPropertyMetadata(((byte)(0)),
                                new PropertyChangedCallback(OnColorValuePropertyChanged)));
        
        /// <summary>
        /// Green Dependency Property
        /// </summary>
        public static readonly DependencyProperty GreenProperty =
                DependencyProperty.Register("Green", typeof(byte), typeof(ColorPickerComboBox),
                        new UIPropertyMetadata(((byte)(0)),
                                new PropertyChangedCallback(OnColorValuePropertyChanged)));
        
        /// <summary>
        /// Blue Dependency Property
        /// </summary>
        public static readonly DependencyProperty BlueProperty =
                DependencyProperty.Register("Blue", typeof(byte), typeof(ColorPickerComboBox),
                        new UIPropertyMetadata(((byte)(0)),
                                new PropertyChangedCallback(OnColorValuePropertyChanged)));
        
        /// <summary>
        /// Alpha Dependency Property
        /// </summary>
        public static readonly DependencyProperty AlphaProperty =
                DependencyProperty.Register("Alpha", typeof(byte), typeof(ColorPickerComboBox),
                        new UIPropertyMetadata(((byte)(255)),
                                new PropertyChangedCallback(OnColorValuePropertyChanged)));
        
        /// <summary>
        /// HexColor Dependency Property
        /// </summary>
        public static readonly DependencyProperty HexColorProperty =
                DependencyProperty.Register("HexColor", typeof(string), typeof(ColorPickerComboBox),
                        new UIPropertyMetadata(string.Empty));
        
        /// <summary>
        /// ButtonBarVisibility Dependency Property
        /// </summary>
        public static readonly DependencyProperty ButtonBarVisibilityProperty =
                DependencyProperty.Register("ButtonBarVisibility", typeof(Visibility), typeof(ColorPickerComboBox),
                        new UIPropertyMetadata(Visibility.Visible));
        
        /// <summary>
        /// ComboBox_Static_Border Dependency Property
        /// </summary>
        public static readonly DependencyProperty ComboBox_Static_BorderProperty =
                DependencyProperty.Register("ComboBox_Static_Border", typeof(SolidColorBrush), typeof(ColorPickerComboBox),
                        new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xffacacac))));
        
        /// <summary>
        /// ComboBox_Static_Glyph Dependency Property
        /// </summary>
        public static readonly DependencyProperty ComboBox_Static_GlyphProperty =
                DependencyProperty.Register("ComboBox_Static_Glyph", typeof(SolidColorBrush), typeof(ColorPickerComboBox),
                        new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xff606060))));
        
        /// <summary>
        /// ComboBox_Static_Background Dependency Property
        /// </summary>
        public static readonly DependencyProperty ComboBox_Static_BackgroundProperty =
                DependencyProperty.Register("ComboBox_Static_Background", typeof(LinearGradientBrush), typeof(ColorPickerComboBox),
                        new PropertyMetadata(new LinearGradientBrush(Func.ToColor(0xfff0f0f0), Func.ToColor(0xffe5e5e5), new Point(0d, 1d), new Point(0, 0)) ));

        #endregion
        private System.ComponentModel.PropertyChangedEventHandler propertyChanged;

        /// <summary>
        /// The property changed event.
        /// </summary>
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged {
            add {
                PropertyChangedEventHandler handler = this.propertyChanged;
                PropertyChangedEventHandler handler2;
                do {
                    handler2 = handler;
                    PropertyChangedEventHandler handler3 = (PropertyChangedEventHandler)System.Delegate.Combine(handler2, value);
                    handler = System.Threading.Interlocked.CompareExchange(ref this.propertyChanged, handler3, handler2);
                } while ((object)handler != (object)handler2);
            }
            remove {
                PropertyChangedEventHandler handler = this.propertyChanged;
                PropertyChangedEventHandler handler2;
                do {
                    handler2 = handler;
                    PropertyChangedEventHandler handler3 = (PropertyChangedEventHandler)System.Delegate.Remove(handler2, value);
                    handler = System.Threading.Interlocked.CompareExchange(ref this.propertyChanged, handler3, handler2);
                } while ((object)handler != (object)handler2);
            }
        }


        /// <summary>
        /// OnPropertyChanged
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName = "") {
            var handler = this.propertyChanged;
            if(handler != null) {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
        private uint[] colors = null;
        private Grid swatchesGrid = null;
        private Grid customColorsGrid = null;
        private Rectangle SelectedColor_rct = null;
        private ComboBoxPickerHelper helper = null;
        private bool doSomething = false;
        private Color initialColor;
    }
}

#pragma warning restore 1591
