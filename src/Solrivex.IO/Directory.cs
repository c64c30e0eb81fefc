using System;
using System.IO;
using Solrivex.Common;

namespace Solrivex.IO
{
	/// <summary>
	/// Klasse zum Behandeln von Verzeichnissen
	/// </summary>
	public class Directory
	{
		#region Create

		/// <summary>
		/// Erstellt ein Verzeichnis wenn es noch nicht bereits angelegt ist
		/// </summary>
		/// <param name="directory">Pfad und Verzeichnisname der angelegt werden soll</param>
		public static void CreateDirectoryIfNotExists(string directory)
		{
			// An existing directory is left alone and raises no error.
			if (!System.IO.Directory.Exists(directory))
			{
				string msg = String.Format("Fehler beim Anlegen vom Verzeichnis '{0}'!", directory);

				try
				{
					System.IO.Directory.CreateDirectory(directory);
				}
				catch (ArgumentNullException e)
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
				catch (ArgumentException e)
				{
					throw new SolrivexCommonException(msg, e);
				}
				catch (IOException e)
				{
					throw new SolrivexCommonException(msg, e);
				}
			}
		}

		#endregion

		#region Gets

		/// <summary>
		/// Gibt die Dateien aus dem angegebenen Verzeichnis wieder
		/// </summary>
		/// <param name="path">Verzeichnispfad aus welchem die Dateien geholt werden sollen</param>    
		/// <returns></returns>
		public static string[] GetFiles(string path)
		{
			// An empty pattern takes the branch that lists only the top folder, so
			// SearchOption.AllDirectories has no effect here.
			return GetFiles(path, "", SearchOption.AllDirectories);
		}

		/// <summary>
		/// Gibt die Dateien aus dem angegebenen Verzeichnis wieder
		/// </summary>
		/// <param name="path">Verzeichnispfad aus welchem die Dateien geholt werden sollen</param>    
		/// <param name="searchPattern">Die gefilterten Files zurück geben</param>    
		/// <returns></returns>
		public static string[] GetFiles(string path, string searchPattern)
		{
			return GetFiles(path, searchPattern, SearchOption.AllDirectories);
		}

		/// <summary>
		/// Gibt die Dateien aus dem angegebenen Verzeichnis wieder
		/// </summary>
		/// <param name="path">Verzeichnispfad aus welchem die Dateien geholt werden sollen</param>   
		/// <param name="searchPattern">Die gefilterten Files zurück geben</param>   
		/// <param name="searchOption">SearchOption, ob alle Verzeichnisse oder nur in dieses Verzeichnis durchsucht werden sollen</param>    
		/// <returns></returns>
		public static string[] GetFiles(string path, string searchPattern, SearchOption searchOption)
		{
			string msg = String.Format("Fehler beim Ermitteln der Files aus dem Verzeichnis '{0}'!", path);
			
			try
			{
				// Without a pattern only the given folder is listed; searchOption is then ignored.
				if (searchPattern == null || searchPattern.Length == 0)
				{
					return System.IO.Directory.GetFiles(path);
				}
				else
				{
					return System.IO.Directory.GetFiles(path, searchPattern, searchOption);
				}
			}
			catch (UnauthorizedAccessException e)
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
		/// Gibt die Verzeichnisse vom angegebenen Verzeichnis wieder
		/// </summary>
		/// <param name="directory"></param>
		/// <returns>Unterverzeichnisse vom angegebenen Verzeichnis</returns>
		public static string[] GetDirectories(string directory)
		{
			// As with GetFiles, an empty pattern lists only direct subdirectories despite
			// AllDirectories.
			return GetDirectories(directory, "", SearchOption.AllDirectories);
		}

		/// <summary>
		/// Gibt die Verzeichnisse vom angegebenen Verzeichnis wieder
		/// </summary>
		/// <param name="path">Verzeichnispfad dessen Unterverzeichnisse man haben will</param>
		/// <param name="searchPattern">Filter für die zurück zu gebenden Verzeichnisse (std = '')</param>
		/// <returns>Unterverzeichnisse vom angegebenen Verzeichnis</returns>
		public static string[] GetDirectories(string path, string searchPattern)
		{
			return GetDirectories(path, searchPattern, SearchOption.AllDirectories);
		}

		/// <summary>
		/// Gibt die Verzeichnisse vom angegebenen Verzeichnis wieder
		/// </summary>
		/// <param name="path">Verzeichnispfad dessen Unterverzeichnisse man haben will</param>
		/// <param name="searchPattern">Filter für die zurück zu gebenden Verzeichnisse (std = '')</param>
		/// <param name="searchOption">SearchOption, ob alle Verzeichnisse oder nur in dieses Verzeichnis durchsucht werden sollen</param>
		/// <returns>Unterverzeichnisse vom angegebenen Verzeichnis</returns>
		public static string[] GetDirectories(string path, string searchPattern, SearchOption searchOption)
		{
			string msg = String.Format(@"Fehler beim Ermitteln der Unterverzeichnisse aus dem Verzeichnis '{0}\{1}'!",
                                 path, searchPattern);

			try
			{
				// With no pattern only direct subdirectories are returned; searchOption only
				// applies when a pattern is given.
				if (searchPattern == null || searchPattern.Length == 0)
				{
					return System.IO.Directory.GetDirectories(path);
				}
				else
				{
					return System.IO.Directory.GetDirectories(path, searchPattern, searchOption);
				}
			}
			catch (ArgumentNullException e)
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
		/// Kopiert ein komplettes Verzeichnis rekursiv an einen anderen Ort
		/// </summary>
		/// <param name="sourceDirectory">Verzeichnis welches kopiert werden soll (Inhalt wird kopiert, der Source-Ordner selber nicht)</param>
		/// <param name="targetDirectory">Verzeichnis wo die Daten hin kopiert werden sollen (wird vorher mit Exceptions angelegt)</param>
		/// <param name="overwrite">Razuzeigen ob ein existentes Files überschrieben werden soll</param>
		public static void Copy(string sourceDirectory, string targetDirectory, bool overwrite)
		{
			Copy(sourceDirectory, targetDirectory, overwrite, null);
		}

		/// <summary>
		/// Kopiert ein komplettes Verzeichnis rekursiv an einen anderen Ort
		/// </summary>
		/// <param name="sourceDirectory">Verzeichnis welches kopiert werden soll (Inhalt wird kopiert, der Source-Ordner selber nicht)</param>
		/// <param name="targetDirectory">Verzeichnis wo die Daten hin kopiert werden sollen (wird vorher mit Exceptions angelegt)</param>
		/// <param name="overwrite">Razuzeigen ob ein existentes Files überschrieben werden soll</param>
		/// <param name="progress">Event wenn neue File geschrieben wird</param>
		public static void Copy(string sourceDirectory, string targetDirectory, bool overwrite, ProgressDelegate progress)
		{
			try
			{
        // A null argument or a missing source makes the copy silently do nothing.
        if (sourceDirectory != null && targetDirectory != null && System.IO.Directory.Exists(sourceDirectory))
        {
          // Length of the source prefix with its separator, with or without a trailing one
          int prefix = sourceDirectory.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar).Length + 1;
          // Alle Directories aus dem Source-Verzeichnis lesen und im Target Verzeichnis erstellen
          string[] directories = System.IO.Directory.GetDirectories(sourceDirectory, "*", SearchOption.AllDirectories);
          foreach (string directory in directories)
          {
            // The source prefix plus its separator is cut off, e.g. "C:\a\b\c" under "C:\a" or
            // "C:\a\" becomes "b\c".
            string targetDir = System.IO.Path.Combine(targetDirectory, directory.Remove(0, prefix));
            if (!System.IO.Directory.Exists(targetDir))
            {
              System.IO.Directory.CreateDirectory(targetDir);
            }
          }

          // Alle Files aus dem Source-Verzeichnis lesen und kopieren
          string[] files = System.IO.Directory.GetFiles(sourceDirectory, "*", SearchOption.AllDirectories);
          for (int i = 0; i < files.Length; i++)
          {
            string file = files[i];

            //Progress-Event zum File kopieren
            if (progress != null)
            {
              // Percentage before copying file i, e.g. file 3 of 8 reports 100*2/8 = 25.
              progress(null, new ProgressEventArgs((100 * i) / files.Length, String.Format("kopiere '{0}'...", System.IO.Path.GetFileName(file))));
            }

            //File kopieren
            string targetFile = System.IO.Path.Combine(targetDirectory, file.Remove(0, prefix));
            // With overwrite false an existing target raises IOException, which stops the whole
            // copy with already copied files left in place.
            System.IO.File.Copy(file, targetFile, overwrite);

            //Progress-Event, File wurde kopiert
            if (progress != null)
            {
              // Percentage after copying, e.g. the last of 8 files gives 800/8 = 100.
              int percentage = (100 * (i + 1)) / files.Length;
              if (percentage > 100)
              {
                percentage = 100;
              }
              progress(null, new ProgressEventArgs(percentage, String.Format("Datei '{0}' kopiert", System.IO.Path.GetFileName(file))));
            }
          }
        }
			}
			catch (IOException e)
			{
				// Only IOException is wrapped; access or argument errors leave this method
				// unwrapped.
				throw new SolrivexCommonException(String.Format(@"Fehler beim Kopieren der Daten von {0} auf {1}", sourceDirectory, targetDirectory), e);
			}
		}
    
		#endregion

    #region Delete
    
    /// <summary>
    /// Verzeichnis löschen
    /// </summary>
    /// <param name="directory">Verzeichnis</param>
    /// <exception cref="SolrivexCommonException">SolrivexCommonException.</exception>
    public static void Delete(string directory)
    {
      try
      {
        // Hat es ein Pfad?
        if (directory != null && directory.Length != 0 && directory != "" && System.IO.Directory.Exists(directory))
        {
          // true removes all contents recursively.
          System.IO.Directory.Delete(directory, true);
        }
      }
      catch (Exception e)
      {
        string msg = String.Format("Fehler beim Löschen vom Verzeichnis '{0}'!", directory);
        throw new SolrivexCommonException(msg, e);
      }
    }
    #endregion

	}
}
