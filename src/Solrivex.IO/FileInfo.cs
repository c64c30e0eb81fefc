using System;
using System.IO;
using Solrivex.Common;

namespace Solrivex.IO
{
	/// <summary>
	/// Klasse für Zugriff auf die FileInfos
	/// </summary>
	public class FileInfo
	{
		/// <summary>
		/// Gibt die FileInfo einer Datei wider (muss vorhanden sein)
		/// </summary>
		/// <param name="fileName">Filename welche die Info wiedergeben soll</param>
		/// <returns></returns>
		public static System.IO.FileInfo Info(string fileName)
		{
			// Null and empty names are rejected before any file-system access.
			if (fileName == null || fileName.Length == 0)
			{
				throw new SolrivexCommonException("Es wurde keine Datei angegeben!");
			}

			// The FileInfo constructor alone would succeed for a missing file, so existence is
			// checked explicitly.
			if (!System.IO.File.Exists(fileName))
			{
				throw new SolrivexCommonException(String.Format("Die Datei '{0}' existiert nicht!", fileName));
			}

			// File information returnen
			System.IO.FileInfo fileInfo;
			string msg = String.Format("Fehler beim Auslesen der FileInformationen von der Datei '{0}'", fileName);
			try
			{
				// The constructor only validates the name, so the errors caught here are about the
				// path itself, not the file contents.
				fileInfo = new System.IO.FileInfo(fileName);
			}
			catch (ArgumentNullException e)
			{
				throw new SolrivexCommonException(msg, e);
			}
			catch (ArgumentException e)
			{
				throw new SolrivexCommonException(msg, e);
			}
			catch (UnauthorizedAccessException e)
			{
				throw new SolrivexCommonException(msg, e);
			}
			catch (NotSupportedException e)
			{
				throw new SolrivexCommonException(msg, e);
			}
			catch (PathTooLongException e)
			{
				throw new SolrivexCommonException(msg, e);
			}
			catch (System.Security.SecurityException e)
			{
				throw new SolrivexCommonException(msg, e);
			}
			return fileInfo;
		}
	}
}
