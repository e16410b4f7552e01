/*
 * A user control that edits four decimal margins (Left, Top, Right, Bottom) in a combo box
 * drop-down that can be accepted or cancelled. When the popup opens, the current four values are
 * saved. When it closes without OnAccept having set isAccepted, the saved values are written back
 * and PropertyChanged is raised with an empty name. OnLoaded attaches a ComboBoxPickerHelper to
 * the inner combo box. OnApplyTemplate copies three brush properties into the control's resources
 * for its template to find.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.ComponentModel;
using Utils.Controls;

namespace Utils.Controls
{
    public partial class MarginPickerComboBox : UserControl, INotifyPropertyChanged
    {
        // ==============================================================================
        public event PropertyChangedEventHandler PropertyChanged;

        // ==============================================================================
        protected virtual void OnPropertyChanged(string propertyName)
        {
            // Copying the event to a local first means a handler removed between the null check
            // and the call can't cause a NullReferenceException.
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null) handler(this, new PropertyChangedEventArgs(propertyName));
        }

        // ==============================================================================
        public static readonly DependencyProperty LeftProperty;
        /// <summary>
        /// The four margin properties are registered as decimal with a 0.0m default and no change
        /// callback, so setting them raises no PropertyChanged from this class.
        /// </summary>
        public static readonly DependencyProperty TopProperty;
        public static readonly DependencyProperty RightProperty;
        public static readonly DependencyProperty BottomProperty;
        /// <summary>
        /// One helper per control instance, attached to the inner combo box once the control has
        /// loaded.
        /// </summary>
        private ComboBoxPickerHelper comboboxPickerHelper = new ComboBoxPickerHelper();

        // ==============================================================================
        static MarginPickerComboBox()
        {
            // Register properties
            LeftProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(58934), typeof (decimal), typeof (MarginPickerComboBox), new UIPropertyMetadata(0.0m));
            // The static constructor runs once for the type before any instance exists, so each
            // name is registered only once for this owner type.
            TopProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(58892), typeof (decimal), typeof (MarginPickerComboBox), new UIPropertyMetadata(0.0m));
            RightProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(58946), typeof (decimal), typeof (MarginPickerComboBox), new UIPropertyMetadata(0.0m));
            BottomProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(58918), typeof (decimal), typeof (MarginPickerComboBox), new UIPropertyMetadata(0.0m));
        }

        // ==============================================================================
        public decimal Left
        {
            // The cast holds because the property is registered as decimal, and SetValue throws on
            // a value of another type.
            get { return (decimal)GetValue(LeftProperty); }
            set { SetValue(LeftProperty, value); }
        }

        // ==============================================================================
        public decimal Top
        {
            get { return (decimal)GetValue(TopProperty); }
            set { SetValue(TopProperty, value); }
        }

        // ==============================================================================
        public decimal Right
        {
            get { return (decimal)GetValue(RightProperty); }
            set { SetValue(RightProperty, value); }
        }

        // ==============================================================================
        public decimal Bottom
        {
            get { return (decimal)GetValue(BottomProperty); }
            set { SetValue(BottomProperty, value); }
        }

        // ==============================================================================
        public MarginPickerComboBox()
        {
            // Loads this control's markup; it must run before any named element such as
            // MarginPickerCombo is used.
            this.InitializeComponent();
        }

        // ==============================================================================
        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Attaching waits for Loaded, so the inner combo box already exists; both arguments
            // are strings fetched through jF2CPSJuwa.
            comboboxPickerHelper.Attach(this.MarginPickerCombo, qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81306), qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81994));
        }



        // ==============================================================================
        public override void OnApplyTemplate()
        {
            // Stores the brushes held at this moment under three resource keys, so lookups inside
            // the template resolve to them; a brush assigned to one of these properties later does
            // not replace its resource entry here.
            this.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81454)] = this.ComboBox_Static_Border;
            this.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81482)] = this.ComboBox_Static_Background;
            this.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81518)] = this.ComboBox_Static_Glyph;
        }

        // ==============================================================================
        public static readonly DependencyProperty ComboBox_Static_BorderProperty =
            DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81844), typeof(SolidColorBrush), typeof(MarginPickerComboBox), new PropertyMetadata(new SolidColorBrush(Func.ToColor( 4289506476u ))));
        /// <summary>
        /// The default brush is created once at registration and shared by every instance that does
        /// not set its own border brush.
        /// </summary>
        public SolidColorBrush ComboBox_Static_Border
        {
            get { return (SolidColorBrush)GetValue(ComboBox_Static_BorderProperty); }
            set { SetValue(ComboBox_Static_BorderProperty, value); }
        }

        // ==============================================================================
        public static readonly DependencyProperty ComboBox_Static_GlyphProperty =
            DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81892), typeof(SolidColorBrush), typeof(MarginPickerComboBox), new PropertyMetadata(new SolidColorBrush(Func.ToColor( 4284506208u ))));
        /// <summary>
        /// As with the border brush, one default glyph brush is shared by all instances that leave
        /// this unset.
        /// </summary>
        public SolidColorBrush ComboBox_Static_Glyph
        {
            get { return (SolidColorBrush)GetValue(ComboBox_Static_GlyphProperty); }
            set { SetValue(ComboBox_Static_GlyphProperty, value); }
        }

        // ==============================================================================
        public static readonly DependencyProperty ComboBox_Static_BackgroundProperty =
            DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81938), typeof(LinearGradientBrush), typeof(MarginPickerComboBox), new PropertyMetadata( 
                new LinearGradientBrush(Func.ToColor( 4293980400u ), Func.ToColor( 4293256677u ), new Point(0.0, 1.0), new Point(0.0, 0.0) )));
        /// <summary>
        /// The default gradient runs from the first colour at the bottom (0,1) to the second at the
        /// top (0,0).
        /// </summary>
        public LinearGradientBrush ComboBox_Static_Background
        {
            get { return (LinearGradientBrush)GetValue(ComboBox_Static_BackgroundProperty); }
            set { SetValue(ComboBox_Static_BackgroundProperty, value); }
        }

        // ==============================================================================
        bool isAccepted = false;
        /// <summary>
        /// These hold the margins as they were when the popup opened; popup_Closed writes them back
        /// unless isAccepted is true, and they read 0 if it closes without having opened.
        /// </summary>
        decimal revertLeft;
        decimal revertTop;
        decimal revertRight;
        decimal revertBottom;

        // ==============================================================================
        void popup_Opened(object sender, EventArgs e)
        {
            // The flag is cleared on every opening so that an accept from an earlier opening can't
            // stop a later revert.
            isAccepted = false;
            revertLeft = Left;
            revertTop = Top;
            revertRight = Right;
            revertBottom = Bottom;
        }

        // ==============================================================================
        void popup_Closed(object sender, EventArgs e)
        {
            // Closing the drop-down by any route other than OnAccept leaves isAccepted false, so
            // the edits made while it was open are rolled back.
            if (!isAccepted)
            {
                Left = revertLeft;
                Top = revertTop;
                Right = revertRight;
                Bottom = revertBottom;
                // An empty property name tells listeners that every property may have changed.
                OnPropertyChanged(string.Empty);
            }
        }

        // ==============================================================================
        private void OnCancel(object sender, RoutedEventArgs e)
        {
            // With the flag false, closing the drop-down makes popup_Closed restore the saved
            // margins.
            isAccepted = false;
            MarginPickerCombo.IsDropDownOpen = false; // This will trigger popup_Closed
        }

        // ==============================================================================
        private void OnAccept(object sender, RoutedEventArgs e)
        {
            // The flag has to be set before the drop-down is closed, because popup_Closed reads it
            // during the close; in the reverse order the accepted values would be reverted.
            isAccepted = true;
            MarginPickerCombo.IsDropDownOpen = false; // This will trigger popup_Closed
        }
    }
}
