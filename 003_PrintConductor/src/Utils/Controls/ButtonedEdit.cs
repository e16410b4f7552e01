/*
 * A text box with an icon button inside its template. It registers dependency properties for the
 * icon's brushes, its geometry, its width-to-height ratio and its paddings. When the template is
 * applied, it copies those values into the control's own Resources, along with sizes derived from
 * the box's Height, so the template can look them up by key. The brush and geometry values go
 * under the same keys used as their registered property names. The button found by template part
 * name receives the handler stored in Click, and all values are read only during OnApplyTemplate.
 */
using System;
using Microsoft.Win32;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Runtime.CompilerServices;
using System.Windows.Media.Animation;

namespace Utils.Controls
{
    public class ButtonedEdit : TextBox {
	#pragma warning disable 67
        /// <summary>
        /// Holds a RoutedEventHandler as a property value rather than as an event. It has no change
        /// callback, so assigning it does not itself touch the button.
        /// </summary>
        public static readonly DependencyProperty ClickProperty;
        /// <summary>
        /// Button taken from the template; SetIconButton keeps its Click subscription in step with
        /// this field.
        /// </summary>
        private Button iconButton;
        public RoutedEventHandler Click
        {
            get { return (RoutedEventHandler)GetValue(ClickProperty); }
            set
            {
                // The first assignment stores the handler as given; later ones add to it instead
                // of replacing it.
                if (Click == null)
                    SetValue(ClickProperty, value);
                else
                {
                    // Combining builds a multicast delegate, so every handler assigned so far runs
                    // on a click. Assigning null leaves the stored value unchanged, since
                    // Delegate.Combine with a null argument returns the other delegate.
                    SetValue(ClickProperty, (RoutedEventHandler)Delegate.Combine(Click, value));
                }
            }
        }


        /// <summary>
        /// Moves the Click handler from the previous button to the new one. Unsubscribing first
        /// means that reapplying a template with the same button does not subscribe the handler
        /// twice. Only the handler stored at the time of this call is attached.
        /// </summary>
        private void SetIconButton(Button value)
        {
            if (this.iconButton != null && this.Click != null)
            {
                this.iconButton.Click -= this.Click;
            }
            this.iconButton = value;
            if (this.iconButton != null && this.Click != null)
            {
                this.iconButton.Click += this.Click;
            }
        }

        public override void OnApplyTemplate()
        {
            // The lookup yields null when the template has no element of that name or the element
            // is not a Button; SetIconButton then only detaches from the old button.
            this.SetIconButton(base.GetTemplateChild(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85078)) as Button);
            base.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85012)] = this.IconFill;
            base.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85032)] = this.IconFillHot;
            base.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85096)] = this.IconFillDisabled;
            base.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84984)] = this.IconPathData;
            // The icon fills the box's height minus the vertical padding top and bottom. Example:
            // Height 26, IconVertPadding 3 and IconXYRatio 1 give iconHeight 20, iconWidth 20 and
            // a text right margin of 23. Height is the explicitly set value, so an unset Height
            // (NaN) makes all three results NaN.
            double iconHeight = base.Height - 2.0 * this.IconVertPadding;
            double iconWidth = iconHeight * this.IconXYRatio;
            double textRightMargin = 3.0 + iconWidth;
            base.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85132)] = iconWidth;
            base.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85154)] = iconHeight;
            // Only the right side carries padding, which pushes the icon in from the box's right
            // edge.
            base.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85178)] = new Thickness(0.0, 0.0, this.IconRightPadding, 0.0);
            // The button size is also set directly on the found button, not only published as
            // resources.
            if (this.iconButton != null)
            {
                this.iconButton.Width = iconWidth;
                this.iconButton.Height = iconHeight;
            }
            // The text area's right margin reserves the icon's width plus 3, so typed text stays
            // clear of the icon.
            base.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85212)] = new Thickness(this.TextLeftPadding, 0.0, textRightMargin, 0.0);
        }
        /// <summary>
        /// Registered in the static constructor; each value is read once per template application.
        /// </summary>
        public static readonly DependencyProperty IconFillProperty;
        public static readonly DependencyProperty IconFillHotProperty;
        public static readonly DependencyProperty IconFillDisabledProperty;
        public static readonly DependencyProperty IconPathDataProperty;
        public static readonly DependencyProperty IconXYRatioProperty;
        public static readonly DependencyProperty TextLeftPaddingProperty;
        public static readonly DependencyProperty IconVertPaddingProperty;
        public static readonly DependencyProperty IconRightPaddingProperty;

        public SolidColorBrush IconFill
        {
            get
            {
                return (SolidColorBrush)base.GetValue(ButtonedEdit.IconFillProperty);
            }
            set
            {
                base.SetValue(ButtonedEdit.IconFillProperty, value);
            }
        }

        public SolidColorBrush IconFillHot
        {
            get
            {
                return (SolidColorBrush)base.GetValue(ButtonedEdit.IconFillHotProperty);
            }
            set
            {
                base.SetValue(ButtonedEdit.IconFillHotProperty, value);
            }
        }


        public SolidColorBrush IconFillDisabled
        {
            get
            {
                return (SolidColorBrush)base.GetValue(ButtonedEdit.IconFillDisabledProperty);
            }
            set
            {
                base.SetValue(ButtonedEdit.IconFillDisabledProperty, value);
            }
        }

        public Geometry IconPathData
        {
            get
            {
                return (Geometry)base.GetValue(ButtonedEdit.IconPathDataProperty);
            }
            set
            {
                base.SetValue(ButtonedEdit.IconPathDataProperty, value);
            }
        }

        public double IconXYRatio
        {
            get
            {
                return (double)base.GetValue(ButtonedEdit.IconXYRatioProperty);
            }
            set
            {
                base.SetValue(ButtonedEdit.IconXYRatioProperty, value);
            }
        }
        public double TextLeftPadding
        {
            get
            {
                return (double)base.GetValue(ButtonedEdit.TextLeftPaddingProperty);
            }
            set
            {
                base.SetValue(ButtonedEdit.TextLeftPaddingProperty, value);
            }
        }

        public double IconVertPadding
        {
            get
            {
                return (double)base.GetValue(ButtonedEdit.IconVertPaddingProperty);
            }
            set
            {
                base.SetValue(ButtonedEdit.IconVertPaddingProperty, value);
            }
        }

        public double IconRightPadding
        {
            get
            {
                return (double)base.GetValue(ButtonedEdit.IconRightPaddingProperty);
            }
            set
            {
                base.SetValue(ButtonedEdit.IconRightPaddingProperty, value);
            }
        }

        /// <summary>
        /// Registers every property with a default: green, red and gray icon brushes, a 16 by 16
        /// square geometry, a ratio of 1, no left text padding, and 3 for the vertical and right
        /// icon paddings. Click gets no default and no change callback. These default objects are
        /// created once and shared by every instance that sets no value of its own.
        /// </summary>
        static ButtonedEdit()
        {
            ClickProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(86590), typeof(RoutedEventHandler), typeof(ButtonedEdit), new PropertyMetadata((PropertyChangedCallback)null));
            IconFillProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85012), typeof(SolidColorBrush), typeof(ButtonedEdit), new PropertyMetadata(Brushes.Green));
            IconFillHotProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85032), typeof(SolidColorBrush), typeof(ButtonedEdit), new PropertyMetadata(Brushes.Red));
            IconFillDisabledProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85096), typeof(SolidColorBrush), typeof(ButtonedEdit), new PropertyMetadata(Brushes.Gray));
            IconPathDataProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(84984), typeof(Geometry), typeof(ButtonedEdit), new PropertyMetadata(new RectangleGeometry(new Rect(0.0, 0.0, 16.0, 16.0))));
            IconXYRatioProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85326), typeof(double), typeof(ButtonedEdit), new PropertyMetadata(1.0));
            TextLeftPaddingProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85352), typeof(double), typeof(ButtonedEdit), new PropertyMetadata(0.0));
            IconVertPaddingProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85386), typeof(double), typeof(ButtonedEdit), new PropertyMetadata(3.0));
            IconRightPaddingProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(85420), typeof(double), typeof(ButtonedEdit), new PropertyMetadata(3.0));
        }
	#pragma warning restore 67
    }
}
