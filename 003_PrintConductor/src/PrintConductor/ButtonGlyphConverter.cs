using System;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using System.Globalization;
using System.CodeDom;

namespace PrintConductor
{
	/// <summary>
	/// Binding converter that picks button glyph colours from the six brushes set up in the static
	/// constructor: the orange shades while a run is going (the button stops it), the green ones
	/// otherwise (it starts one). The value is the window's status, or a bool "running"; the
	/// parameter picks the shade, 0 (default) to 2 from darkest to lightest.
	/// </summary>
	public class ButtonGlyphConverter : IValueConverter
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		public object Convert(object value, Type TargetType, object parameter, CultureInfo culture)
		{
			bool running;
			if (value is MainWindow.GlobalStatus status)
				running = status == MainWindow.GlobalStatus.Processing || status == MainWindow.GlobalStatus.Cancelling;
			else if (value is bool b)
				running = b;
			else
				return null;

			int shade;
			if (parameter == null || !int.TryParse(parameter.ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, out shade))
				shade = 0;
			switch (shade)
			{
				case 1: return running ? lightOrangeBrush : greenBrush;
				case 2: return running ? amberBrush : lightGreenBrush;
				default: return running ? orangeBrush : darkGreenBrush;
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public ButtonGlyphConverter()
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		static ButtonGlyphConverter()
		{
			Utils.Records.IssuerHelperRecord.RunProperty();
			Utils.Records.IssuerHelperRecord.ListProperty();
			Utils.Bridges.CreatorProxy.CompareEvent();
			// Each brush is built once from a packed unsigned colour value and held in a static
			// readonly field, so every converter instance shares the same six brushes and none is
			// ever reassigned.
			ButtonGlyphConverter.orangeBrush = new SolidColorBrush(Utils.Func.ToColor(4294156032u));
			ButtonGlyphConverter.lightOrangeBrush = new SolidColorBrush(Utils.Func.ToColor(4294948889u));
			ButtonGlyphConverter.amberBrush = new SolidColorBrush(Utils.Func.ToColor(4294951973u));
			ButtonGlyphConverter.darkGreenBrush = new SolidColorBrush(Utils.Func.ToColor(4278231808u));
			ButtonGlyphConverter.greenBrush = new SolidColorBrush(Utils.Func.ToColor(4279876633u));
			ButtonGlyphConverter.lightGreenBrush = new SolidColorBrush(Utils.Func.ToColor(4280666149u));
		}

		private static readonly SolidColorBrush orangeBrush;
		private static readonly SolidColorBrush lightOrangeBrush;
		private static readonly SolidColorBrush amberBrush;
		private static readonly SolidColorBrush darkGreenBrush;
		private static readonly SolidColorBrush greenBrush;
		private static readonly SolidColorBrush lightGreenBrush;
	}
}
