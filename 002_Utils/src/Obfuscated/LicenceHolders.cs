namespace Utils
{
	// Stand-ins for two obfuscated classes of the product's licence code that Activation calls
	// and that the tree does not hold. The licence cipher is not rebuilt: the stand-in leaves
	// nothing readable in the buffer it is given, so every serial and activation key is refused.

	internal static class jBLgeMrfIeM1m6wAMM
	{
		/// <summary>
		/// Licence type bits of a serial (KeyFlags.Options).
		/// </summary>
		internal enum LrJ5s8BEdLgHySKNrH
		{
		}
	}

	internal static class IGUHS0yTK9cMVriNiK
	{
		internal class QIbvV80ryOqCf47Mf4
		{
			internal QIbvV80ryOqCf47Mf4(string key)
			{
			}

			/// <summary>
			/// Clears the buffer: no serial or activation key decodes.
			/// </summary>
			internal void woNbnUghyu(byte[] data)
			{
				System.Array.Clear(data, 0, data.Length);
			}
		}
	}
}
