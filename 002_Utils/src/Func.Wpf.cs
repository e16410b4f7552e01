using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;

namespace Utils
{
	/// <summary>
	/// WPF helpers of Func: tree searches, text and screen measures, icons.
	/// </summary>
	public static partial class Func
	{
		/// <summary>
		/// The first descendant in the visual tree (depth first) that the predicate accepts.
		/// </summary>
		public static DependencyObject FindChild(DependencyObject parent, Func<DependencyObject, bool> predicate)
		{
			return FindVisualChild(parent, predicate);
		}

		public static DependencyObject FindVisualChild(DependencyObject parent, Func<DependencyObject, bool> predicate)
		{
			if (parent == null)
				return null;
			int n = VisualTreeHelper.GetChildrenCount(parent);
			for (int i = 0; i < n; i++)
			{
				var child = VisualTreeHelper.GetChild(parent, i);
				if (predicate(child))
					return child;
				var found = FindVisualChild(child, predicate);
				if (found != null)
					return found;
			}
			return null;
		}

		public static T FindVisualChild<T>(DependencyObject parent) where T : DependencyObject
		{
			return FindVisualChild(parent, x => x is T) as T;
		}

		/// <summary>
		/// All descendants of type T in the visual tree.
		/// </summary>
		public static List<T> GetVisualChildren<T>(DependencyObject parent) where T : DependencyObject
		{
			var result = new List<T>();
			if (parent == null)
				return result;
			int n = VisualTreeHelper.GetChildrenCount(parent);
			for (int i = 0; i < n; i++)
			{
				var child = VisualTreeHelper.GetChild(parent, i);
				if (child is T t)
					result.Add(t);
				result.AddRange(GetVisualChildren<T>(child));
			}
			return result;
		}

		public static T FindVisualAncestor<T>(DependencyObject obj) where T : DependencyObject
		{
			return FindVisualAncestor(obj, x => x is T) as T;
		}

		/// <summary>
		/// True when the mouse is over the column whose header has the tag (or name) tagName.
		/// </summary>
		public static bool IsListViewColumnClickedByTagName(ListView listView, string tagName)
		{
			if (!(listView?.View is GridView gridView))
				return false;
			var x = Mouse.GetPosition(listView).X;
			var scroller = FindVisualChild<ScrollViewer>(listView);
			if (scroller != null)
				x += scroller.HorizontalOffset;
			double left = 0;
			foreach (var column in gridView.Columns)
			{
				if (x >= left && x < left + column.ActualWidth)
				{
					var header = column.Header as FrameworkElement;
					return header != null && (header.Tag as string == tagName || header.Name == tagName);
				}
				left += column.ActualWidth;
			}
			return false;
		}

		/// <summary>
		/// Size the text takes in the given font, in device-independent units.
		/// </summary>
		public static Size GetTextSize(string text, FontFamily fontFamily, double fontSize, FontStyle fontStyle,
			FontWeight fontWeight, FontStretch fontStretch)
		{
			var ft = new FormattedText(text ?? "", System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
				new Typeface(fontFamily, fontStyle, fontWeight, fontStretch), fontSize, Brushes.Black);
			return new Size(ft.WidthIncludingTrailingWhitespace, ft.Height);
		}

		/// <summary>
		/// The shell icon of the file, or of its type when the file does not exist (e.g.
		/// "dummy.pdf"); null when there is none.
		/// </summary>
		public static ImageSource GetIcon(string path, bool small = false)
		{
			var info = new NativeMethods.SHFILEINFO();
			uint flags = NativeMethods.SHGFI_ICON | NativeMethods.SHGFI_USEFILEATTRIBUTES |
				(small ? NativeMethods.SHGFI_SMALLICON : NativeMethods.SHGFI_LARGEICON);
			try
			{
				if (NativeMethods.SHGetFileInfo(path, 0x80 /* FILE_ATTRIBUTE_NORMAL */, ref info,
					(uint)Marshal.SizeOf(typeof(NativeMethods.SHFILEINFO)), flags) == IntPtr.Zero || info.hIcon == IntPtr.Zero)
					return null;
				var source = Imaging.CreateBitmapSourceFromHIcon(info.hIcon, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());
				source.Freeze();
				return source;
			}
			catch
			{
				return null;
			}
			finally
			{
				if (info.hIcon != IntPtr.Zero)
					NativeMethods.DestroyIcon(info.hIcon);
			}
		}
	}
}
