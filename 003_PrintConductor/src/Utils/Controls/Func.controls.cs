using System;
using System.Windows;
using System.Windows.Media;

namespace Utils
{
    /// <summary>
    /// The colour and tree helpers of Func that the controls and the window style call.
    /// </summary>
    public static partial class Func
    {
        /// <summary>
        /// Colour from a packed 0xAARRGGBB value, e.g. 0xFF606060 is opaque dark grey.
        /// </summary>
        public static Color ToColor(uint argb)
        {
            return Color.FromArgb((byte)(argb >> 24), (byte)(argb >> 16), (byte)(argb >> 8), (byte)argb);
        }

        /// <summary>
        /// The colour packed as 0xAARRGGBB; the inverse of ToColor.
        /// </summary>
        public static uint ToUint(Color color)
        {
            return ((uint)color.A << 24) | ((uint)color.R << 16) | ((uint)color.G << 8) | color.B;
        }

        /// <summary>
        /// The nearest visual parent (not the element itself) that matches, or null.
        /// </summary>
        public static DependencyObject FindVisualAncestor(DependencyObject element, System.Func<DependencyObject, bool> match)
        {
            for (var p = element == null ? null : VisualTreeHelper.GetParent(element); p != null; p = VisualTreeHelper.GetParent(p))
                if (match(p))
                    return p;
            return null;
        }

        /// <summary>
        /// The nearest logical parent (not the element itself) that matches, or null.
        /// </summary>
        public static DependencyObject FindLogicalAncestor(DependencyObject element, System.Func<DependencyObject, bool> match)
        {
            for (var p = element == null ? null : LogicalTreeHelper.GetParent(element); p != null; p = LogicalTreeHelper.GetParent(p))
                if (match(p))
                    return p;
            return null;
        }

        /// <summary>
        /// Horizontal dots per inch of the screen (96 at 100 %).
        /// </summary>
        public static double GetDpiX()
        {
            using (var g = System.Drawing.Graphics.FromHwnd(IntPtr.Zero))
                return g.DpiX;
        }

        /// <summary>
        /// A screen point in device pixels (as PointToScreen gives it) turned into device-independent
        /// units, which the system menu expects.
        /// </summary>
        public static Point HighDpiMonitorCorrection(Point point)
        {
            double scale = GetDpiX() / 96.0;
            return new Point(point.X / scale, point.Y / scale);
        }
    }
}
