using System;
using System.Windows.Data;

using System.Globalization;
using System.Windows.Media;
using PrintConductor.Licensing;
using PrintConductor.Times;
using PrintConductor.Stubs;

namespace PrintConductor
{
    /// <summary>
    /// Inside namespace PrintConductor, an unqualified ImageSourceConverter binds to this class
    /// before the System.Windows.Media type of the same name.
    /// </summary>
    public class ImageSourceConverter : IValueConverter
    {
        /// <summary>
        /// This field is public and static, so every converter instance shares it and any code can
        /// replace it.
        /// </summary>
        public static PrintConductor.Mocks.PrototypeCollectionMock m_IssuerCandidate;

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {

            // Null is passed to the target as its value. No fallback applies.
            return null;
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
