using Utils;

namespace Protection
{
	/// <summary>
	/// Scrambles InstallInfo's data in place, keyed by a name (the ".reg" file name): the
	/// library's GammaEncryption stream cipher, so that Decode with the same key undoes Encode.
	/// </summary>
	public class DataEncoder
	{
		private readonly string key;

		public DataEncoder(string key)
		{
			this.key = key ?? "";
		}

		public void Encode(byte[] data)
		{
			new GammaEncryption(key).Encrypt(data);
		}

		public void Decode(byte[] data)
		{
			new GammaEncryption(key).Decrypt(data);
		}
	}
}

namespace PS
{
}
