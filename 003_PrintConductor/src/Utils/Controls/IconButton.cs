/*
 * Defines a Button subclass that adds an icon and per-state brushes, all stored as WPF dependency
 * properties so XAML, styles, bindings and triggers can set or read them. The static constructor
 * points the control at its own default style. The static registrations fix each property's name,
 * type and default. The CLR properties only wrap GetValue and SetValue. When a template is
 * applied, any state icon template still null is filled from the base IconTemplate, so a base
 * template set by then gives every state an icon.
 */
using System.Windows;
using System.Windows.Controls;

namespace Utils.Controls
{
    /// <summary>
    /// Declares no fields of its own; every setting lives in the dependency property system, so
    /// values from XAML, styles or code share one store and its precedence rules.
    /// </summary>
    public class IconButton : Button
    {
        /// <summary>
        /// A static constructor runs once for the type before first use, so the override covers
        /// every IconButton; without it the control would keep Button's default style key and pick
        /// up the plain Button style.
        /// </summary>
        static IconButton()
        {
            // The template that shows the icon is the default style in Themes/Generic.xaml.
            DefaultStyleKeyProperty.OverrideMetadata(typeof(IconButton), new FrameworkPropertyMetadata(typeof(IconButton)));
        }

        #region Enums

        /// <summary>
        /// Values for IconLocation, whose default is Left. This class never reads IconLocation, so
        /// how each member places the icon, Free included, is settled wherever the property is
        /// consumed.
        /// </summary>
        public enum Location
        {
            Left,
            Right,
            Top,
            Bottom,
            Free
        }

        #endregion

        #region Dependency properties

        /// <summary>
        /// An Image element rather than a template, null by default and separate from the
        /// IconTemplate family, which OnApplyTemplate never touches.
        /// </summary>
        public static readonly DependencyProperty IconProperty =
            DependencyProperty.Register("Icon", typeof (Image), typeof (IconButton), new UIPropertyMetadata(null));

        /// <summary>
        /// Base icon template and the only source OnApplyTemplate copies from; leaving it null also
        /// leaves the three state templates unfilled.
        /// </summary>
        public static readonly DependencyProperty IconTemplateProperty =
            DependencyProperty.Register("IconTemplate", typeof (DataTemplate), typeof (IconButton),
                                        new UIPropertyMetadata(null));

        /// <summary>
        /// The hot, pressed and disabled templates default to null; one left unset is filled from
        /// IconTemplate when the template is applied, so set one only to give that state a
        /// different icon.
        /// </summary>
        public static readonly DependencyProperty IconTemplateHotProperty =
            DependencyProperty.Register("IconTemplateHot", typeof (DataTemplate), typeof (IconButton),
                                        new UIPropertyMetadata(null));

        public static readonly DependencyProperty IconTemplatePressedProperty =
            DependencyProperty.Register("IconTemplatePressed", typeof (DataTemplate), typeof (IconButton),
                                        new UIPropertyMetadata(null));

        public static readonly DependencyProperty IconTemplateDisabledProperty =
            DependencyProperty.Register("IconTemplateDisabled", typeof (DataTemplate), typeof (IconButton),
                                        new UIPropertyMetadata(null));

        public static readonly DependencyProperty IconLocationProperty =
            DependencyProperty.Register("IconLocation", typeof (Location), typeof (IconButton),
                                        new FrameworkPropertyMetadata(Location.Left));

        /// <summary>
        /// Both alignment properties default to Center.
        /// </summary>
        public static readonly DependencyProperty HorizontalIconAlignmentProperty =
            DependencyProperty.Register("HorizontalIconAlignment", typeof (HorizontalAlignment), typeof (IconButton),
                                        new FrameworkPropertyMetadata(HorizontalAlignment.Center));

        public static readonly DependencyProperty VerticalIconAlignmentProperty =
            DependencyProperty.Register("VerticalIconAlignment", typeof (VerticalAlignment), typeof (IconButton),
                                        new FrameworkPropertyMetadata(VerticalAlignment.Center));

        /// <summary>
        /// new Thickness() is zero on every side, so there is no icon margin unless one is set.
        /// </summary>
        public static readonly DependencyProperty IconMarginProperty =
            DependencyProperty.Register("IconMargin", typeof (Thickness), typeof (IconButton),
                                        new UIPropertyMetadata(new Thickness()));

        /// <summary>
        /// The mouse-over, pressed and disabled brushes follow one pattern: background and border
        /// share a default (Red, Red, DarkGray) while foreground has its own (Black, Black, Gray).
        /// Members of Brushes are frozen shared instances, so one can serve as the default for
        /// every button.
        /// </summary>
        public static readonly DependencyProperty MouseOverBackgroundProperty =
            DependencyProperty.Register("MouseOverBackground", typeof (System.Windows.Media.Brush), typeof (IconButton),
                                        new FrameworkPropertyMetadata(System.Windows.Media.Brushes.Red));

        public static readonly DependencyProperty MouseOverBorderBrushProperty =
            DependencyProperty.Register("MouseOverBorderBrush", typeof (System.Windows.Media.Brush), typeof (IconButton),
                                        new FrameworkPropertyMetadata(System.Windows.Media.Brushes.Red));

        public static readonly DependencyProperty MouseOverForegroundProperty =
            DependencyProperty.Register("MouseOverForeground", typeof (System.Windows.Media.Brush), typeof (IconButton),
                                        new FrameworkPropertyMetadata(System.Windows.Media.Brushes.Black));

        public static readonly DependencyProperty MousePressedBackgroundProperty =
            DependencyProperty.Register("MousePressedBackground", typeof (System.Windows.Media.Brush), typeof (IconButton),
                                        new FrameworkPropertyMetadata(System.Windows.Media.Brushes.Red));

        public static readonly DependencyProperty MousePressedBorderBrushProperty =
            DependencyProperty.Register("MousePressedBorderBrush", typeof (System.Windows.Media.Brush), typeof (IconButton),
                                        new FrameworkPropertyMetadata(System.Windows.Media.Brushes.Red));

        public static readonly DependencyProperty MousePressedForegroundProperty =
            DependencyProperty.Register("MousePressedForeground", typeof (System.Windows.Media.Brush), typeof (IconButton),
                                        new FrameworkPropertyMetadata(System.Windows.Media.Brushes.Black));

        public static readonly DependencyProperty DisabledBackgroundProperty =
            DependencyProperty.Register("DisabledBackground", typeof (System.Windows.Media.Brush), typeof (IconButton),
                                        new FrameworkPropertyMetadata(System.Windows.Media.Brushes.DarkGray));

        public static readonly DependencyProperty DisabledBorderBrushProperty =
            DependencyProperty.Register("DisabledBorderBrush", typeof (System.Windows.Media.Brush), typeof (IconButton),
                                        new FrameworkPropertyMetadata(System.Windows.Media.Brushes.DarkGray));

        public static readonly DependencyProperty DisabledForegroundProperty =
            DependencyProperty.Register("DisabledForeground", typeof (System.Windows.Media.Brush), typeof (IconButton),
                                        new FrameworkPropertyMetadata(System.Windows.Media.Brushes.Gray));

        #endregion

        #region CLR properties

        /// <summary>
        /// These wrappers only call GetValue and SetValue; XAML and bindings reach the dependency
        /// properties directly, so logic added to a setter would not run for those paths.
        /// </summary>
        public Image Icon
        {
            get { return (Image) GetValue(IconProperty); }
            set { SetValue(IconProperty, value); }
        }

        public DataTemplate IconTemplate
        {
            get { return (DataTemplate) GetValue(IconTemplateProperty); }
            set { SetValue(IconTemplateProperty, value); }
        }

        public DataTemplate IconTemplateHot
        {
            get { return (DataTemplate) GetValue(IconTemplateHotProperty); }
            set { SetValue(IconTemplateHotProperty, value); }
        }

        public DataTemplate IconTemplatePressed
        {
            get { return (DataTemplate) GetValue(IconTemplatePressedProperty); }
            set { SetValue(IconTemplatePressedProperty, value); }
        }

        public DataTemplate IconTemplateDisabled
        {
            get { return (DataTemplate) GetValue(IconTemplateDisabledProperty); }
            set { SetValue(IconTemplateDisabledProperty, value); }
        }

        public Location IconLocation
        {
            // GetValue returns object; the cast cannot fail because SetValue rejects values that
            // are not of the registered type.
            get { return (Location) GetValue(IconLocationProperty); }
            set { SetValue(IconLocationProperty, value); }
        }

        public HorizontalAlignment HorizontalIconAlignment
        {
            get { return (HorizontalAlignment) GetValue(HorizontalIconAlignmentProperty); }
            set { SetValue(HorizontalIconAlignmentProperty, value); }
        }

        public VerticalAlignment VerticalIconAlignment
        {
            get { return (VerticalAlignment) GetValue(VerticalIconAlignmentProperty); }
            set { SetValue(VerticalIconAlignmentProperty, value); }
        }

        public Thickness IconMargin
        {
            get { return (Thickness) GetValue(IconMarginProperty); }
            set { SetValue(IconMarginProperty, value); }
        }

        public System.Windows.Media.Brush MouseOverBackground
        {
            get { return (System.Windows.Media.Brush) GetValue(MouseOverBackgroundProperty); }
            set { SetValue(MouseOverBackgroundProperty, value); }
        }

        public System.Windows.Media.Brush MouseOverBorderBrush
        {
            get { return (System.Windows.Media.Brush) GetValue(MouseOverBorderBrushProperty); }
            set { SetValue(MouseOverBorderBrushProperty, value); }
        }

        public System.Windows.Media.Brush MouseOverForeground
        {
            get { return (System.Windows.Media.Brush) GetValue(MouseOverForegroundProperty); }
            set { SetValue(MouseOverForegroundProperty, value); }
        }

        public System.Windows.Media.Brush MousePressedBackground
        {
            get { return (System.Windows.Media.Brush) GetValue(MousePressedBackgroundProperty); }
            set { SetValue(MousePressedBackgroundProperty, value); }
        }

        public System.Windows.Media.Brush MousePressedBorderBrush
        {
            get { return (System.Windows.Media.Brush) GetValue(MousePressedBorderBrushProperty); }
            set { SetValue(MousePressedBorderBrushProperty, value); }
        }

        public System.Windows.Media.Brush MousePressedForeground
        {
            get { return (System.Windows.Media.Brush) GetValue(MousePressedForegroundProperty); }
            set { SetValue(MousePressedForegroundProperty, value); }
        }

        public System.Windows.Media.Brush DisabledBackground
        {
            get { return (System.Windows.Media.Brush) GetValue(DisabledBackgroundProperty); }
            set { SetValue(DisabledBackgroundProperty, value); }
        }

        public System.Windows.Media.Brush DisabledBorderBrush
        {
            get { return (System.Windows.Media.Brush) GetValue(DisabledBorderBrushProperty); }
            set { SetValue(DisabledBorderBrushProperty, value); }
        }

        public System.Windows.Media.Brush DisabledForeground
        {
            get { return (System.Windows.Media.Brush) GetValue(DisabledForegroundProperty); }
            set { SetValue(DisabledForegroundProperty, value); }
        }

        #endregion

        /// <summary>
        /// WPF calls this each time a template is applied to the control. The base call runs first
        /// to keep the base class's handling before the icon fallbacks are filled in.
        /// </summary>
        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();

            // With IconTemplate null at this point, nothing is filled and the state templates keep
            // their current values, possibly null.
            if (IconTemplate != null)
            {
                // Each check reads the effective value, so a template supplied by a style or
                // binding counts as set and is left alone. Example: IconTemplate A and
                // IconTemplatePressed B, others unset, give Hot A, Pressed B, Disabled A.
                if (IconTemplateHot == null)
                    IconTemplateHot = IconTemplate;
                if (IconTemplatePressed == null)
                    IconTemplatePressed = IconTemplate;
                if (IconTemplateDisabled == null)
                    IconTemplateDisabled = IconTemplate;
            }
        }
    }
}
