/*
 * Builds the text shown for a paper-size choice from seven bound values. Three flags pick the
 * mode, and the first one set wins. Its result is a fixed label, the paper definition's text, or a
 * width, height and unit string. With any other input it returns UnsetValue.
 */
namespace Utils.Controls
{
	using static Paper;
	using System;
	using System.Globalization;
	using System.Runtime.CompilerServices;
	using System.Windows;
	using System.Windows.Data;

	public class PaperSizePickerConverter : IMultiValueConverter
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		public object Convert(object[] values, Type TargetType, object parameter, CultureInfo culture)
		{
			if (values.Length == 7)
			{
				if ((bool)values[0])
				{
					return qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(26182);
				}
				// When this flag is set but no paper definition is bound, the custom-size check
				// below still runs.
				if ((bool)values[1])
				{
					PD paperDefinition;
					if ((paperDefinition = (values[3] as PD)) != null)
					{
						return paperDefinition.ToString();
					}
				}
				if ((bool)values[2])
				{
					string widthText;
					if ((widthText = (values[4] as string)) != null)
					{
						string heightText;
						if ((heightText = (values[5] as string)) != null)
						{
							string unitText = values[6] as string;
							Measurement.Unit unit;
							// The unit name is parsed case-insensitively only to validate it; the
							// caller's text is appended unchanged.
							if (unitText != null && Enum.TryParse<Measurement.Unit>(unitText, true, out unit))
							{
								decimal width = PaperSizePickerComboBox.TextToDecimal(widthText);
								decimal height = PaperSizePickerComboBox.TextToDecimal(heightText);
								return width.ToString(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(59960)) + qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(59972) + height.ToString(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(59960)) + qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(13992) + unitText;
							}
						}
					}
				}
			}
			// UnsetValue makes the binding fall back to its fallback value instead of showing
			// text.
			return DependencyProperty.UnsetValue;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
		{
			// The binding is one-way, so edits are never converted back.
			throw new NotSupportedException();
		}
	}
}
