using System;
using System.Windows.Data;

using System.Globalization;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using PrintConductor.Licensing;

namespace PrintConductor
{
    /// <summary>
    /// Inside namespace PrintConductor, an unqualified ImageSourceConverter binds to this class
    /// before the System.Windows.Media type of the same name. Turns an image path or URI (a
    /// string or Uri) into an ImageSource; an empty or unreadable one gives null. One way only.
    /// </summary>
    public class ImageSourceConverter : IValueConverter
    {
        /// <summary>
        /// The settings dialog that is open (set by SettingsDialog).
        /// </summary>
        internal static SettingsDialog dlg;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            Uri uri = value as Uri;
            string s = value as string;
            if (uri == null && !string.IsNullOrEmpty(s))
                Uri.TryCreate(s, UriKind.RelativeOrAbsolute, out uri);
            if (uri == null)
                return null;
            try
            {
                return new BitmapImage(uri);
            }
            catch
            {
                // A missing or unreadable image shows nothing.
                return null;
            }
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public ImageSourceConverter()
        {
        }

        static ImageSourceConverter()
        {
            StubCandidateLicense.ViewStrategy();
        }
    }
}
