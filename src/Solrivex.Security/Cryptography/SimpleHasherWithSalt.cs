using System;
using System.Security.Cryptography;
using System.Text;

namespace Solrivex.Security.Cryptography
{
	/// <summary>
	/// Prüft Texte gegen einen gesalzenen Hash: Base64 von SHA256(UTF-8 Text + Salt), gefolgt vom Salt.
	/// </summary>
	public static class SimpleHasherWithSalt
	{
		private const int HashLength = 32;

		/// <summary>
		/// Prüft, ob der Text zum Hash passt; ein ungültiger Hash passt zu keinem Text
		/// </summary>
		public static bool VerifyHash(string plainText, string hash)
		{
			if (plainText == null || hash == null)
				return false;

			byte[] hashWithSalt;
			try
			{
				hashWithSalt = Convert.FromBase64String(hash);
			}
			catch (FormatException)
			{
				return false;
			}

			if (hashWithSalt.Length <= HashLength)
				return false;

			byte[] plain = Encoding.UTF8.GetBytes(plainText);
			byte[] salted = new byte[plain.Length + hashWithSalt.Length - HashLength];
			Buffer.BlockCopy(plain, 0, salted, 0, plain.Length);
			Buffer.BlockCopy(hashWithSalt, HashLength, salted, plain.Length, hashWithSalt.Length - HashLength);

			byte[] computed;
			using (SHA256 sha = SHA256.Create())
			{
				computed = sha.ComputeHash(salted);
			}

			int diff = 0;
			for (int i = 0; i < HashLength; i++)
			{
				diff |= computed[i] ^ hashWithSalt[i];
			}
			return diff == 0;
		}
	}
}
