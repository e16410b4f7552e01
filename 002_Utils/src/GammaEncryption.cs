/*
 * In-place byte-wise stream cipher: each byte is XORed with a keystream byte taken from key2, and
 * then all three keys advance using the plaintext byte. Decrypt must therefore feed back the
 * decrypted byte, and both sides must start from Reset with the same password.
 */
using System;
using System.Text;

namespace Utils
{
internal class GammaEncryption
{
	private uint key0, key1, key2;

	public GammaEncryption(string password)
	{
		Reset(password);
	}

	public void Encrypt(byte[] buffer)
	{
		for (int i = 0; i < buffer.Length; i++)
		{
			var b = buffer[i];
			buffer[i] ^= CryptByte();
			UpdateKeys(b);
		}
	}

	public void Decrypt(byte[] buffer)
	{
		for (int i = 0; i < buffer.Length; i++)
			UpdateKeys(buffer[i] ^= CryptByte());
	}
	
	public void Reset(string password)
	{
		key0 = Func.CRCUpdate(0, Encoding.UTF8.GetBytes(password));
		key1 = 0x23456789; key2 = 0x34567890;
	}

	private byte CryptByte()
	{
		var c = (ushort)(key2 | 2);
		return (byte)((c * (c ^ 1)) >> 8);
	}

	private void UpdateKeys(byte val)
	{
		key0 = Func.CRCByte(key0, val);
		key1 = (key1 + (byte)key0) * 134775813 + 1;
		key2 = Func.CRCByte(key2, (byte)(key1 >> 24));
	}
}
}
