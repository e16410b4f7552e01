using System;
using System.Globalization;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.CodeDom;

namespace PrintConductor
{
	/// <summary>
	/// Binding converter for list row numbers; Convert and ConvertBack as shown both return null
	/// for any input.
	/// </summary>
	public class RowNumberConverter : IValueConverter
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		public object Convert(object value, Type TargetType, object parameter, CultureInfo culture)
		{
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public RowNumberConverter()
		{
		}
		/// <summary>
		/// Static setup runs once, before the first use of the type, and only calls the shared
		/// record helper.
		/// </summary>
		static RowNumberConverter()
		{
			Utils.Records.IssuerHelperRecord.RunProperty();
		}
	}
}
