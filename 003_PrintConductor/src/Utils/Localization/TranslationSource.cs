/*
 * A singleton binding source whose indexer returns the translation of a key through T._XAML.
 * Assigning a different CurrentCulture raises PropertyChanged so that bindings on the indexer,
 * such as those built by LocExtension, read their translations again.
 */
using System;
using System.ComponentModel;
using System.Globalization;

namespace Utils.Localization
{
	public class TranslationSource : INotifyPropertyChanged
	{
		private static readonly TranslationSource _instance = new TranslationSource();

		public static TranslationSource Instance
		{
			get { return (_instance); }
		}

		public string this[string key]
		{
			get { return (T._XAML(key)); }
		}

		private CultureInfo _currentCulture = null;

		public CultureInfo CurrentCulture
		{
			get { return (_currentCulture); }
			set
			{
				if (_currentCulture != value)
				{
					_currentCulture = value;
					// Assigning the same culture again raises nothing.
					PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(String.Empty));
				}
			}
		}

		public event PropertyChangedEventHandler PropertyChanged;
	}
}
