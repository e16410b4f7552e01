/*
 * A one-way binding converter turns a bool into a background brush: false gives the shared
 * defBackground and true gives transparent.
 */
namespace Utils.Controls
{
	using System;
	using System.Globalization;
	using System.Runtime.CompilerServices;
	using System.Windows.Data;
	using System.Windows.Media;

	public class TxtBackgroundConverter : IValueConverter
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		public object Convert(object value, Type TargetType, object parameter, CultureInfo culture)
		{
			// A null or non-bool value throws on this cast.
			if (!(bool)value)
			{
				return TxtBackgroundConverter.defBackground;
			}
			return Brushes.Transparent;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotImplementedException();
		}

		/// <summary>
		/// Returned as-is.
		/// </summary>
		public static object defBackground;
	}
}
