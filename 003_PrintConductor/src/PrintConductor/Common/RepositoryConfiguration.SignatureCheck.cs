/*
 * Checks that this assembly's own file still matches a stored signature. The static
 * setterConfiguration field doubles as a run-once guard, so the check happens on the first call
 * only. A key blob is read from a resource and decrypted into that field. Then the file's bytes
 * are fed to a hash: two header blocks with some fields blanked, the section headers, and each
 * section's raw data minus the signature range. The stored signature is checked against that hash,
 * and any failure while loading the key or hashing counts as tampering and throws.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;

namespace PrintConductor.Common {
	internal partial class RepositoryConfiguration
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		[DispatcherStatusStub(typeof(DispatcherStatusStub.ReaderAttribute<object>[]))]
		internal static void DeleteWatcher()
		{
			if (setterConfiguration != null)
			{
				return;
			}

			FindSystem();
			AssetSystem(true);
			setterConfiguration = new RSACryptoServiceProvider();

			var assemblyPath = (string)StopSystem(LoginSystem(typeof(RepositoryConfiguration).TypeHandle).Assembly);
			if (assemblyPath == null)
			{
				return;
			}

			// A zero result from OrderSystem for the path skips the whole check without reporting
			// tampering.
			if (OrderSystem(assemblyPath) == 0)
			{
				return;
			}

			HashAlgorithm hash = null;
			string hashOid = null;
			try
			{
				hash = (HashAlgorithm)PatchSystem();
				hashOid = (string)CalculateSystem("SHA1");
				if (!CompareSystem(assemblyPath))
				{
					return;
				}
			}
			catch
			{
				return;
			}

			var tampered = false;

			try
			{
				var resource = new DicAttribute((Stream)LogoutSystem(m_ClientConfiguration, "Value.Method"));
				VisitSystem(EnableSystem(resource), 0L);
				var encryptedKey = (byte[])CollectSystem(resource, (int)ComputeSystem(EnableSystem(resource)));

				// The 32-byte key and 16-byte IV arrays go to the decryptor with CBC mode set.
				var key = new byte[32];
				var iv = new byte[16];

				var algorithm = (SymmetricAlgorithm)ConnectSystem();
				ConcatSystem(algorithm, CipherMode.CBC);
				var decryptor = (ICryptoTransform)SelectSystem(algorithm, key, iv);

				var output = (Stream)ResetSystem();
				var cryptoStream = new CryptoStream(output, decryptor, CryptoStreamMode.Write);
				ViewSystem(cryptoStream, encryptedKey, 0, encryptedKey.Length);
				CloneSystem(cryptoStream);
				CancelSystem(setterConfiguration, FlushSystem(UpdateSystem(), CreateSystem(output)));
				DestroySystem(output);
				DestroySystem(cryptoStream);
				RateSystem(resource);
			}
			catch
			{
				tampered = true;
			}

			if (!tampered)
			{
				try
				{
					var file = new FileStream(assemblyPath, FileMode.Open, FileAccess.Read, FileShare.Read);
					var reader = new BinaryReader(file);
					var buffer = new byte[65536];

					InitSystem(hash, file, 152u, buffer);
					var isPe32 = !(ManageSystem(reader) == 523);
					int optionalHeaderLength = isPe32 ? 96 : 112;

					VisitSystem(file, 152L);
					InstantiateSystem(file, buffer, 0, optionalHeaderLength);
					// Four bytes at offset 64 are zeroed before hashing, so their contents never
					// change the result.
					Array.Clear(buffer, 64, 4);
					GetSystem(hash, buffer, 0, optionalHeaderLength);

					InstantiateSystem(file, buffer, 0, 128);
					// Likewise, eight bytes at offset 32 of the next 128-byte block are blanked
					// before hashing.
					Array.Clear(buffer, 32, 8);
					GetSystem(hash, buffer, 0, 128);

					long sectionHeadersOffset = DefineSystem(file);
					VisitSystem(file, 134L);
					int sectionCount = ManageSystem(reader);
					VisitSystem(file, sectionHeadersOffset);
					InitSystem(hash, file, (uint)(sectionCount * 40), buffer);
					long sectionHeadersEnd = DefineSystem(file);

					VisitSystem(file, isPe32 ? 360L : 376L);
					uint cliHeaderRva = RunSystem(reader);
					uint cliHeaderOffset = StartSystem(cliHeaderRva, sectionCount, sectionHeadersOffset, reader);
					VisitSystem(file, cliHeaderOffset + 32u);
					uint signatureRva = RunSystem(reader);
					uint signatureSize = RunSystem(reader);
					long signatureStart = StartSystem(signatureRva, sectionCount, sectionHeadersOffset, reader);
					long signatureEnd = signatureStart + signatureSize;

					VisitSystem(file, sectionHeadersEnd);
					for (int section = 0; section < sectionCount; section++)
					{
						VisitSystem(file, sectionHeadersOffset + section * 40 + 16L);
						uint remaining = RunSystem(reader);
						uint rawDataPointer = RunSystem(reader);
						VisitSystem(file, rawDataPointer);

						// Bytes before signatureStart are hashed, and bytes inside the signature
						// range are skipped. For example, at position 450 with signatureEnd 528,
						// skipped is 78: with 60 bytes remaining the section ends, and with 200
						// remaining, 122 are left after seeking past the signature.
						while (remaining > 0u)
						{
							long position = DefineSystem(file);
							if (position >= signatureEnd)
							{
								InitSystem(hash, file, remaining, buffer);
								break;
							}

							if (position < signatureStart)
							{
								uint chunk = (uint)ValidateSystem(signatureStart - position, remaining);
								InitSystem(hash, file, chunk, buffer);
								remaining -= chunk;
							}
							else
							{
								uint skipped = (uint)(signatureEnd - position);
								if (skipped >= remaining)
								{
									break;
								}

								remaining -= skipped;
								VisitSystem(file, DefineSystem(file) + skipped);
							}
						}
					}

					PrintSystem(hash, new byte[0], 0, 0);
					VisitSystem(file, signatureStart);
					var signature = (byte[])PopSystem(reader, (int)signatureSize);
					TestSystem(signature);
					// The result is false only when SetupSystem accepts the signature for the
					// computed hash and the SHA1 OID.
					tampered = !SetupSystem(setterConfiguration, CheckSystem(hash), hashOid, signature);
				}
				catch
				{
					tampered = true;
				}
			}

			if (tampered)
			{
				// The message is the assembly-derived text followed by " is tampered.".
				throw new Exception((string)InterruptSystem(RestartSystem(SearchSystem(LoginSystem(typeof(RepositoryConfiguration).TypeHandle).Assembly)), " is tampered."));
			}
		}
	}
}
