/*
 * Encrypts a byte array into a file and reads it back. On save, a random salt goes through
 * CreateAes, which derives both the AES key and the HMAC key from the passphrase and that salt.
 * The encryptor then writes salt, IV and ciphertext into a memory stream, and the MAC over those
 * bytes is appended. On load, the file is split at the same fixed offsets and the MAC is checked
 * before anything is decrypted. Any failure in either direction comes out as a
 * SolrivexCommonException that wraps the cause.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Solrivex.Common;

namespace Solrivex.Security.Cryptography
{
	/// <summary>
	/// Verschlüsselt Daten symmetrisch (AES) in eine Datei und liest sie wieder.
	/// Aufbau der Datei: Salt (16 Bytes), IV (16 Bytes), verschlüsselte Daten, HMAC-SHA256 (32 Bytes)
	/// über alles davor, so dass eine falsche oder beschädigte Datei erkannt wird.
	/// </summary>
	public static class SimpleFileCrypter
	{
		private const string Passphrase = "Solrivex.SimpleFileCrypter";
		private const int SaltLength = 16;
		private const int IVLength = 16;
		private const int MacLength = 32;

		/// <summary>
		/// Verschlüsselt die Daten und speichert sie in die Datei (eine vorhandene wird ersetzt)
		/// </summary>
		public static void SaveAndEncryptData(string file, byte[] data)
		{
			try
			{
				byte[] salt = new byte[SaltLength];
				using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
				{
					rng.GetBytes(salt);
				}

				// The salt passed in here is the one written to the file, so on loading, CreateAes
				// with that stored salt yields the same AES key and MAC key again.
				using (Aes aes = CreateAes(salt, out byte[] macKey))
				using (MemoryStream stream = new MemoryStream())
				{
					// A new random IV is generated on every save and stored right after the salt,
					// at offset 16.
					aes.GenerateIV();
					stream.Write(salt, 0, salt.Length);
					stream.Write(aes.IV, 0, aes.IV.Length);
					using (ICryptoTransform encryptor = aes.CreateEncryptor())
					{
						byte[] cipher = encryptor.TransformFinalBlock(data, 0, data.Length);
						stream.Write(cipher, 0, cipher.Length);
					}
					// The snapshot is taken before the MAC is written, so the MAC covers salt, IV
					// and cipher but not itself.
					byte[] content = stream.ToArray();
					using (HMACSHA256 hmac = new HMACSHA256(macKey))
					{
						byte[] mac = hmac.ComputeHash(content);
						stream.Write(mac, 0, mac.Length);
					}
					System.IO.File.WriteAllBytes(file, stream.ToArray());
				}
			}
			catch (Exception e)
			{
				throw new SolrivexCommonException(String.Format("Fehler beim Verschlüsseln der Datei '{0}'!", file), e);
			}
		}

		/// <summary>
		/// Liest die Datei und gibt die entschlüsselten Daten zurück
		/// </summary>
		public static byte[] LoadAndDecryptData(string file)
		{
			try
			{
				byte[] content = System.IO.File.ReadAllBytes(file);
				// The minimum is 16 + 16 + 32 = 64 bytes; anything shorter would make cipherLength
				// negative.
				if (content.Length < SaltLength + IVLength + MacLength)
				{
					throw new CryptographicException("Die Datei ist zu kurz.");
				}

				byte[] salt = new byte[SaltLength];
				byte[] iv = new byte[IVLength];
				Buffer.BlockCopy(content, 0, salt, 0, SaltLength);
				Buffer.BlockCopy(content, SaltLength, iv, 0, IVLength);
				// For example, a 112-byte file gives 112 - 16 - 16 - 32 = 48 bytes of cipher,
				// starting at offset 32.
				int cipherLength = content.Length - SaltLength - IVLength - MacLength;

				using (Aes aes = CreateAes(salt, out byte[] macKey))
				{
					using (HMACSHA256 hmac = new HMACSHA256(macKey))
					{
						byte[] mac = hmac.ComputeHash(content, 0, content.Length - MacLength);
						// OR-ing the XOR of every byte visits all 32 bytes without an early exit;
						// diff stays 0 only if each byte matches.
						int diff = 0;
						for (int i = 0; i < MacLength; i++)
						{
							diff |= mac[i] ^ content[content.Length - MacLength + i];
						}
						if (diff != 0)
						{
							throw new CryptographicException("Die Prüfsumme der Datei stimmt nicht.");
						}
					}

					// The IV is set and decryption starts only after the MAC has matched.
					aes.IV = iv;
					using (ICryptoTransform decryptor = aes.CreateDecryptor())
					{
						return decryptor.TransformFinalBlock(content, SaltLength + IVLength, cipherLength);
					}
				}
			}
			catch (Exception e)
			{
				throw new SolrivexCommonException(String.Format("Fehler beim Entschlüsseln der Datei '{0}'!", file), e);
			}
		}

		/// <summary>
		/// PBKDF2 over the passphrase with 1000 iterations. The first 32 bytes become the AES-256
		/// key and the next 32 the MAC key, so swapping the two GetBytes calls would make files
		/// written under one order fail the MAC check under the other.
		/// </summary>
		private static Aes CreateAes(byte[] salt, out byte[] macKey)
		{
			using (Rfc2898DeriveBytes derive = new Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(Passphrase), salt, 1000))
			{
				Aes aes = Aes.Create();
				aes.Key = derive.GetBytes(32);
				macKey = derive.GetBytes(32);
				return aes;
			}
		}
	}
}
