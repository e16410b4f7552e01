/*
 * A WPF value converter that returns null from both Convert and ConvertBack for every value, type,
 * parameter and culture. Its static constructor calls RepositoryConfiguration.PrepareWatcher and
 * then DeleteWatcher once, before the first use.
 */
namespace PrintConductor.Maps
{
    using PrintConductor.Common;
    using System;
    using System.Runtime.CompilerServices;
    using System.Windows.Data;
    using System.Globalization;

    public class TokenizerStub : IValueConverter
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public object Convert(object value, Type TargetType, object parameter, CultureInfo culture)
        {
            // The target property receives null.
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static TokenizerStub()
        {
            RepositoryConfiguration.PrepareWatcher();
            RepositoryConfiguration.DeleteWatcher();
        }
    }
}
