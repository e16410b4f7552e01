using System.Windows.Data;

namespace Utils.Localization
{
	public class LocExtension : Binding
	{
		private static string FormatText(string text)
		{
			// Each dot becomes a line break.
			return text.Replace(".", "\n");
		}
	}
}
