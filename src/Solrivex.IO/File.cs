using System;
using System.IO;
using Solrivex.Common;

namespace Solrivex.IO
{
	/// <summary>
	/// Summary description for File.
	/// </summary>
	public class File
	{
    /// <summary>
    /// Verarbeitung der Copy Funktion mit der Prüfung des Overwrite!
    /// </summary>
    /// <param name="sourceFileName">Der Name der Source File</param>
    /// <param name="destFileName">Der Name der Destination File</param>
    /// <returns>Copy durchführen (True) oder nicht (False)</returns>
    public static bool CheckIfFileCopyIsNecessary(string sourceFileName, string destFileName)
    {
      // Passing "false" means an existing target is never compared and the copy is reported as not
      // needed.
      return CheckIfFileCopyIsNecessary(sourceFileName, destFileName, "false");
    }
    
    /// <summary>
		/// Verarbeitung der Copy Funktion mit der Prüfung des Overwrite!
		/// </summary>
		/// <param name="sourceFileName">Der Name der Source File</param>
		/// <param name="destFileName">Der Name der Destination File</param>
    /// <param name="overwrite">Overwrite auf true oder auf false setzen (kein Vergleich des Files wenn Overwrite auf "false" gesetzt wird!</param>
		/// <returns>Copy durchführen (True) oder nicht (False)</returns>
		public static bool CheckIfFileCopyIsNecessary(string sourceFileName, string destFileName, string overwrite)
		{
			bool ret = false;
      // A missing target always needs a copy, whatever overwrite says.
      if (!System.IO.File.Exists(destFileName))
			{
				ret = true;
			}
			else if (String.Compare(overwrite, "true", true) == 0)
			{
				// With overwrite, the copy is needed only when the hashes differ.
				ret = !FileHasher.CheckIfFileEqual(sourceFileName, destFileName);
			}
			return ret;
		}

		/// <summary>
		/// Setzten vor Attribut für ein File
		/// </summary>
		/// <param name="file">File wo das Attribut gesetzt werden soll</param>
		/// <param name="attribute">Attribut das gesetzt werden soll</param>
		public static void SetAttributes(string file, FileAttributes attribute)
		{
			string msg = String.Format("Fehler beim Setzten der Attibute für die Datei '{0}'", file);

			try
			{
				System.IO.File.SetAttributes(file, attribute);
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
			catch (IOException e)
			{
				throw new SolrivexCommonException(msg, e);
			}
		}

		#region Delete

    /// <summary>
    /// Löscht die angegebene File
    /// </summary>
    /// <param name="file">Files die gelösch werden soll</param>
    public static void Delete(string file)
    {
      string msg = String.Format("Fehler beim Löschen des Files '{0}'!", file);

      try
      {
        System.IO.File.Delete(file);
      }
      catch (ArgumentNullException e)
      {
        throw new SolrivexCommonException(msg, e);
      }
      catch (NotSupportedException e)
      {
        throw new SolrivexCommonException(msg, e);
      }
      catch (UnauthorizedAccessException e)
      {
        throw new SolrivexCommonException(msg, e);
      }
      catch (ArgumentException e)
      {
        throw new SolrivexCommonException(msg, e);
      }
      catch (IOException e)
      {
        throw new SolrivexCommonException(msg, e);
      }
    }
		#endregion

		#region Copy

		/// <summary>
		/// Datei kopieren mit Fehler Manager
		/// </summary>
		/// <param name="sourceFileName">Der Name der Datei welche kopiert werden soll (muss vorhanden sein)</param>
		/// <param name="destFileName">Der Name der Datei in welche kopiert werden soll (falls gesty schon existiert wird Fehler geworfen</param>
		public static void Copy(string sourceFileName, string destFileName)
		{
			// Without overwrite, an existing target raises IOException, which is wrapped.
			Copy(sourceFileName, destFileName, false);
		}

		/// <summary>
		/// Datei kopieren mit Fehler Manager
		/// </summary>
		/// <param name="sourceFileName">Der Name der Datei welche kopiert werden soll (muss vorhanden sein)</param>
		/// <param name="destFileName">Der Name der Datei in welche kopiert werden soll (falls gesty schon existiert wird Fehler geworfen</param>
		/// <param name="overwrite">Definiert, ob eine existierende Zieldatei überschrieben werden darf. True, wenn sich die Datei überschreiben lässt; andernfalls false.</param>
		public static void Copy(string sourceFileName, string destFileName, bool overwrite)
		{
			string msg = String.Format("Fehler beim Kopieren von '{0}' nach '{1}'!", sourceFileName, destFileName);

			try
			{
				System.IO.File.Copy(sourceFileName, destFileName, overwrite);
			}
			catch (UnauthorizedAccessException e)
			{
				throw new SolrivexCommonException(msg, e);
			}
			catch (NotSupportedException e)
			{
				throw new SolrivexCommonException(msg, e);
			}
			catch (ArgumentNullException e)
			{
				throw new SolrivexCommonException(msg, e);
			}
			catch (ArgumentException e)
			{
				throw new SolrivexCommonException(msg, e);
			}
			catch (IOException e)
			{
				throw new SolrivexCommonException(msg, e);
			}
		}

		/// <summary>
		/// Kopiert ein Default-File wenn das File nicht vorhanden ist
		/// </summary>
		/// <param name="file">File Besitz</param>
		/// <param name="defaultFile">Datei welche kopiert werden soll</param>
		public static void CopyDefaultFileIfFileNotFound(string file, string defaultFile)
		{	
      // The message first names the target file and is switched to the default file just before
      // copying, so errors name the step that failed.
      string msgFormat = "Fehler beim Kopieren der Datei '{0}'!";
			string msg = String.Format(msgFormat, file);
			try
			{
				if (!System.IO.File.Exists(file))
				{
					// The target folder is created first because File.Copy does not create missing
					// directories.
					Directory.CreateDirectoryIfNotExists(System.IO.Path.GetDirectoryName(file));
					msg = String.Format(msgFormat, defaultFile);

					// overwrite true covers the case where the file appears between the existence
					// check and the copy.
					Copy(defaultFile, file, true);
				}
			}
			catch (Exception e)
			{
				throw new SolrivexCommonException(msg, e);
			}
		}
		#endregion
	}
}
