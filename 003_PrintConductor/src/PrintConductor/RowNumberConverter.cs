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
	/// Binding converter for list row numbers: bound to a ListViewItem, gives its 1-based position
	/// in the list; anything else gives null. One way only.
	/// </summary>
	public class RowNumberConverter : IValueConverter
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		public object Convert(object value, Type TargetType, object parameter, CultureInfo culture)
		{
			var item = value as ListViewItem;
			if (item == null)
				return null;
			var list = ItemsControl.ItemsControlFromItemContainer(item);
			if (list == null)
				return null;
			return (list.ItemContainerGenerator.IndexFromContainer(item) + 1).ToString(culture);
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
