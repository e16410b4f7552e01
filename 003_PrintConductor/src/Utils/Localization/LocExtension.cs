using System.Windows.Data;

namespace Utils.Localization
{
	public class LocExtension : Binding
	{
		/// <summary>
		/// A one-way binding to the translation of name, refreshed when the language changes.
		/// </summary>
		public LocExtension(string name) : base("[" + name + "]")
		{
			Mode = BindingMode.OneWay;
			Source = TranslationSource.Instance;
		}

		private static string FormatText(string text)
		{
			// Each dot becomes a line break.
			return text.Replace(".", "\n");
		}
	}
}
