using System;
using System.IO;
using Solrivex.Common;

namespace Solrivex.IO
{
  /// <summary>
  /// Klasse zum Behandeln von physikalischen Pfaden im File-System
  /// </summary>
  public class Path
  {
    /// <summary>
    /// Setzt an das Ende des Pfades "\"
    /// </summary>
    /// <param name="path">Path</param>
    /// <returns>Path mit "\" am Ende</returns>
    public static string CompletePathWithFinalSlash(string path)
    {
      // A path that already ends in a backslash is returned unchanged, so the call can be repeated
      // without doubling the separator.
      if (!path.EndsWith(@"\"))
      {
        return path + @"\";
      }
      return path;
    }

    /// <summary>
    /// Ersetzt einen relativen Pfadteil mit einem anderen Text, wenn der relative Pfadteil am Anfang des Pfades steht
    /// </summary>
    /// <param name="path">Pfad worin relativer Pfadteil ersetzt werden soll</param>
    /// <param name="replace">Die Komponente mit welchem der relative Pfadteil ersetzt werden soll</param>
    public static string ReplaceRelativePath(string path, string replace)
    {
      if (path.StartsWith(@".\"))
      {
        // Only the leading ".\" is replaced; a later one, as in "..\", stays.
        return replace + path.Substring(2);
      }
      return path;
    }

    /// <summary>
    /// Gibt den Pfad des Verzeichnisses von einem File zurück
    /// </summary>
    /// <param name="file">File</param>
    /// <returns>Path von Verzeichnis</returns>
    public static string GetDirectoryName(string file)
    {
      string msg = String.Format("Fehler beim Lesen des Verzeichnisnamens von '{0}'!", file);
      try
      {
        return System.IO.Path.GetDirectoryName(file);
      }
      catch (ArgumentException e)
      {
        // ArgumentException and PathTooLongException are rewrapped so callers only have to catch
        // SolrivexCommonException.
        throw new SolrivexCommonException(msg, e);
      }
      catch (PathTooLongException e)
      {
        throw new SolrivexCommonException(msg, e);
      }
    }

    /// <summary>
    /// Formt ein Laufwerkspfad in einen kopierbaren UNC Pfad
    /// </summary>
    /// <param name="path">Lokaler Pfad (z.B.: 'C:\test.txt')</param>
    /// <returns>Kopierbarer UNC Pfad (z.B.: '\\Desktop\C$\test.txt')</returns>
    public static string GetUNCPath(string path)
    {
      // Null or unfilled input skips the conversion and falls through to the null return.
      if (CheckValue.CheckIfValueFilled(path))
      {
        //wenn nur ein Laufwert angegeben ist (also z.B: 't'), dann wieder einen Doppelpunkt herstellen
        if (path.Length == 1)
        {
          path = String.Format("{0}:", path);
        }

        //Pfad in UNC Pfad formatieren
        string ret = Solrivex.Share.ShareCollection.PathToUnc(path);
        // Only a result starting with a backslash counts as a share path; anything else, such as
        // an unmapped local path, yields null.
        if (ret.StartsWith(@"\"))
        {
          if (ret.EndsWith(@"\"))
            return ret.Remove(ret.Length - 1);
          else
            return ret;
        }
      }

      // Null means the path was empty or could not be turned into a share path.
      return null;
    }
  }
}
