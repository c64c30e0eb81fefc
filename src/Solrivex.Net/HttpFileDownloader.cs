using System;
using System.Net;
using Solrivex.Common;

namespace Solrivex.Net
{
	/// <summary>
	/// Lädt Dateien über HTTP herunter
	/// </summary>
	public class HttpFileDownloader
	{
		/// <summary>
		/// Speichert, was die Adresse liefert, in die Zieldatei (eine vorhandene wird ersetzt)
		/// </summary>
		/// <param name="uri">Adresse der Datei</param>
		/// <param name="targetFile">Zieldatei</param>
		/// <param name="useDefaultCredentials">true: mit den Anmeldedaten des Benutzers anfragen</param>
		public void Download(Uri uri, string targetFile, bool useDefaultCredentials)
		{
			try
			{
				using (WebClient client = new WebClient())
				{
					client.UseDefaultCredentials = useDefaultCredentials;
					client.DownloadFile(uri, targetFile);
				}
			}
			catch (Exception e)
			{
				throw new SolrivexCommonException(String.Format("Fehler beim Herunterladen von '{0}' nach '{1}'!", uri, targetFile), e);
			}
		}
	}
}
