namespace Utils
{
	// The two licence classes that Activation calls: the licence type bits of a serial, and the
	// cipher, which leaves nothing readable in the buffer it is given, so every serial and
	// activation key is refused.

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
