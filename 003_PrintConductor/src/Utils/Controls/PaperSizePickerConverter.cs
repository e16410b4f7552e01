namespace Utils.Controls
{
	using static Paper;
	using System;
	using System.Globalization;
	using System.Runtime.CompilerServices;
	using System.Windows;
	using System.Windows.Data;

	/// <summary>
	/// Builds the paper size caption from seven bound values; any other count, or no matching
	/// branch, yields UnsetValue.
	/// </summary>
	public class PaperSizePickerConverter : IMultiValueConverter
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		public object Convert(object[] values, Type TargetType, object parameter, CultureInfo culture)
		{
			if (values.Length == 7)
			{
				// Flags are checked in order, so the first true one wins.
				if ((bool)values[0])
				{
					return qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(26182);
				}
				// Falls through to the custom-size branch when values[3] is not a PD.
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
					string text;
					if ((text = (values[4] as string)) != null)
					{
						string text2;
						if ((text2 = (values[5] as string)) != null)
						{
							string text3 = values[6] as string;
							string source = text3;
							Measurement.Unit result;
							// The unit is matched case-insensitively but shown as typed.
							if (text3 != null && Enum.TryParse<Measurement.Unit>(source, true, out result))
							{
								decimal num = PaperSizePickerComboBox.TextToDecimal(text);
								decimal num2 = PaperSizePickerComboBox.TextToDecimal(text2);
								return num.ToString(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(59960)) + qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(59972) + num2.ToString(qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(59960)) + qd23nVa2ECv42aGH5RM.WxUMarak6ii3JK1icmJ.jF2CPSJuwa(13992) + source;
							}
						}
					}
				}
			}
			return DependencyProperty.UnsetValue;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
		{
			throw new NotSupportedException();
		}
	}
}
