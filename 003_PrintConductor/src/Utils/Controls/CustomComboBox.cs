/*
 * A combo box whose border, glyph and background brushes are dependency properties. Applying the
 * template first runs the standard ComboBox template logic. It then stores the three current
 * values in the control's own Resources, where the template can look them up by key. Values are
 * copied only at that moment, so a later change reaches the template only when the template is
 * applied again.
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
    public class CustomComboBox : ComboBox {
	#pragma warning disable 67
        /// <summary>
        /// Each of the three properties has a plain CLR wrapper below and is copied into Resources
        /// in OnApplyTemplate.
        /// </summary>
        public static readonly DependencyProperty ComboBox_Static_BorderProperty;
        public static readonly DependencyProperty ComboBox_Static_GlyphProperty;
        public static readonly DependencyProperty ComboBox_Static_BackgroundProperty;

        public SolidColorBrush ComboBox_Static_Border
        {
            get
            {
                return (SolidColorBrush)base.GetValue(CustomComboBox.ComboBox_Static_BorderProperty);
            }
            set
            {
                base.SetValue(CustomComboBox.ComboBox_Static_BorderProperty, value);
            }
        }

        public SolidColorBrush ComboBox_Static_Glyph
        {
            get
            {
                return (SolidColorBrush)base.GetValue(CustomComboBox.ComboBox_Static_GlyphProperty);
            }
            set
            {
                base.SetValue(CustomComboBox.ComboBox_Static_GlyphProperty, value);
            }
        }

        public LinearGradientBrush ComboBox_Static_Background
        {
            get
            {
                return (LinearGradientBrush)base.GetValue(CustomComboBox.ComboBox_Static_BackgroundProperty);
            }
            set
            {
                base.SetValue(CustomComboBox.ComboBox_Static_BackgroundProperty, value);
            }
        }

        public override void OnApplyTemplate()
        {
            // The base call runs first, so the standard template handling finishes before the
            // resources are written.
            base.OnApplyTemplate();
            base.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(86604)] = this.ComboBox_Static_Border;
            base.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(86652)] = this.ComboBox_Static_Background;
            base.Resources[qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(86708)] = this.ComboBox_Static_Glyph;
        }

        /// <summary>
        /// Defaults are built once here and shared by every instance that sets no value of its own.
        /// The background default is a two-stop gradient whose start point (0,1) lies at the bottom
        /// and whose end point (0,0) lies at the top, so it runs upward.
        /// </summary>
        static CustomComboBox()
        {
            ComboBox_Static_BorderProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81844), typeof(SolidColorBrush), typeof(CustomComboBox), new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xFFACACACu))));
            ComboBox_Static_GlyphProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81892), typeof(SolidColorBrush), typeof(CustomComboBox), new PropertyMetadata(new SolidColorBrush(Func.ToColor(0xFF606060u))));
            ComboBox_Static_BackgroundProperty = DependencyProperty.Register(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(81938), typeof(LinearGradientBrush), typeof(CustomComboBox), new PropertyMetadata(new LinearGradientBrush(Func.ToColor(0xFFF0F0F0u), Func.ToColor(0xFFE5E5E5u), new Point(0.0, 1.0), new Point(0.0, 0.0))));
        }
	
	#pragma warning restore 67
    }
}
