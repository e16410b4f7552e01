/*
 * Connects T's language handling to WPF. SetLanguage switches the language through T and, on
 * success, copies the thread's UI culture into TranslationSource so bound text refreshes.
 * FillCombobox lists the languages T reports in a combo box. Both return false on any exception.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Threading;

namespace Utils.Localization
{
	public static class WPFLocalization
	{
		public static bool SetLanguage(string lid, string localizationSubfolder
			= "Localization")
		{
			try
			{
				if (T.SetLanguage(lid, localizationSubfolder))
				{
					// The culture is read from the current thread after T.SetLanguage returns
					// true.
					TranslationSource.Instance.CurrentCulture = Thread.CurrentThread.CurrentUICulture;
					return (true);
				}
			}
			catch
			{
			}

			return (false);
		}

		public static bool FillCombobox(ComboBox cbx, string selectedLang)
		{
			try
			{
				// Item1 is the language identifier, stored as the item's Tag and compared with
				// selectedLang. Item3 is the text shown in the list.
				List<Tuple<string, string, string>> languages = T.GetLanguages("Ru");
				cbx.Items.Clear();
				foreach (Tuple<string, string, string> language in languages)
				{
					int index = cbx.Items.Add(new ComboBoxItem()
					{
						Content = language.Item3,
						Tag = language.Item1
					});
					// The comparison ignores case, so "EN" selects the entry "en". A null
					// selectedLang throws, and the method then returns false.
					if (selectedLang.Equals(language.Item1, System.StringComparison.InvariantCultureIgnoreCase))
					{
						cbx.SelectedIndex = index;
					}
				}
				return (true);
			}
			catch
			{
			}
			// Returns false only when filling fails.
			return (false);
		}
	}
}
