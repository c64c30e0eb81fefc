using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Solrivex.Common;

namespace Solrivex.IO
{
	/// <summary>
	/// Methoden zum vergleichen von Files
	/// </summary>
	public static class FileHasher
	{
    /// <summary>
    /// Liefert einen Hash eines angegebenen Files
    /// </summary>
    /// <param name="file">File mit vollem Pfad</param>
    /// <returns>Erstellter Hash vom File</returns>
    public static string GetMd5FileHash(string file)
    {
      // An empty string is returned for an empty name and for a missing file.
      string ret = String.Empty;

      if (file == null || file.Length == 0)
      {
        return ret;
      }

      //ist ein File angegeben?
      if (System.IO.File.Exists(file))
      {
        byte[] fileBytes;
        try
        {
          //File-HMAC
          using (HMACSHA1 hmac = new HMACSHA1(Encoding.GetEncoding("ISO-8859-1").GetBytes("FileHash")))
          using (FileStream fileStream = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read))
          {
            fileBytes = hmac.ComputeHash(fileStream);
          }
        }
        catch (IOException e) { throw new SolrivexCommonException(e.Message, e); }

        // Hash Konvertieren
		    ret = Convert.ToBase64String(fileBytes);
      }
      
      return ret;
    }

    /// <summary>
    /// Prüft zwei Dateien, ob sie anhand ihres Hashes identisch sind
    /// </summary>
    /// <param name="file1"></param>
    /// <param name="file2"></param>
		/// <returns>true = Files sind identisch</returns>
		public static bool CheckIfFileEqual(string file1, string file2)
    {
      // Two missing files both hash to an empty string and are therefore reported as equal.
      if (GetMd5FileHash(file1) == GetMd5FileHash(file2))
      {
        return true;
      }
      else return false;
		}
	}
}
