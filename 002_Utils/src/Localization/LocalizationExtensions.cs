namespace Utils.Localization
{
	public static class LocalizationExtensions
	{
		/// <summary>
		/// "text"._() translates the text, as T._("text").
		/// </summary>
		public static string _(this string text, string context = "")
		{
			return T._(text, context);
		}
	}
}
