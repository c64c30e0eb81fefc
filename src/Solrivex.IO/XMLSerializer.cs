/*
 * Turns objects into XML files and back with XmlSerializer, either as plain UTF-8 text or as a
 * byte array passed through SimpleFileCrypter. The load methods build the type passed in and
 * return it as object for the caller to cast, while the save methods serialize by the runtime type
 * of the value. Plain load and save rewrap file and argument exceptions in
 * SolrivexCommonException, naming the file in the message.
 */
using System;
using System.IO;
using System.Xml.Serialization;
using Solrivex.Common;
using Solrivex.Security.Cryptography;

namespace Solrivex.IO
{
  /// <summary>
  /// Hilfsklasse für die Serialisierung auf die By XML Datei verwendet wird
  /// </summary>
  public class XMLSerializer
  {
    /// <summary>
    /// OpenText reads the file as UTF-8, which matches what SaveXML writes, so the two form a round
    /// trip for the same type.
    /// </summary>
    public static object LoadXML(string file, Type destinationType)
    {
      string errorMsg = String.Format("Fehler beim Laden vom File '{0}'!", file);
      
      // Datei laden
      try
      {
        using (StreamReader reader = System.IO.File.OpenText(file))
        {
          // Von XML array deserialisieren
          XmlSerializer serializer = new XmlSerializer(destinationType);
          return serializer.Deserialize(reader);
        }
      }
      catch (UnauthorizedAccessException e)
      {
        throw new SolrivexCommonException(errorMsg, e);
      }
      catch (IOException e)
      {
        throw new SolrivexCommonException(errorMsg, e);
      }
      catch (ArgumentException e)
      {
        throw new SolrivexCommonException(errorMsg, e);
      }
      catch (InvalidOperationException e)
      {
        // XmlSerializer reports malformed XML or a type mismatch as InvalidOperationException, so
        // this turns bad content into SolrivexCommonException too.
        throw new SolrivexCommonException(errorMsg, e);
      }
    }

    public static void SaveXML(string file, object value)
    {
      string errorMsg = String.Format("Fehler beim Speichern und Verschlüsseln der Datei '{0}'!", file);

      try
      {
        // Passing false replaces any existing file instead of appending to it, and the UTF-8
        // encoding also writes a byte order mark at the start.
        using (StreamWriter writer = new StreamWriter(file, false, System.Text.Encoding.UTF8))
        {
          // A null value fails here with NullReferenceException, which none of the catch blocks
          // below turn into SolrivexCommonException.
          XmlSerializer serializer = new XmlSerializer(value.GetType());
          serializer.Serialize(writer, value);
        }
      }
      catch (UnauthorizedAccessException e)
      {
        throw new SolrivexCommonException(errorMsg, e);
      }
      catch (IOException e)
      {
        throw new SolrivexCommonException(errorMsg, e);
      }
      catch (ArgumentException e)
      {
        throw new SolrivexCommonException(errorMsg, e);
      }
    }

    public static object LoadAndDecryptXML(string file, Type destinationType)
    {
      string errorMsg = String.Format("Fehler beim Laden und Entschlüsseln vom File '{0}'!", file);

      byte[] decryptedXmlData = { };

      try
      {
        // Only SolrivexCommonException from the crypter is rewrapped here; deserialization errors below
        // pass out unwrapped.
        decryptedXmlData = SimpleFileCrypter.LoadAndDecryptData(file);
      }
      catch (SolrivexCommonException ex)
      {
        throw new SolrivexCommonException(errorMsg, ex);
      }

      // The decrypted bytes are deserialized straight from memory, without a temporary file.
      using (MemoryStream stream = new MemoryStream(decryptedXmlData))
      {
        XmlSerializer serializer = new XmlSerializer(destinationType);
        return serializer.Deserialize(stream);
      }
    }

    public static void SaveAndEncryptXML(string file, object value)
    {
      // The whole document is serialized into memory first, UTF-8 by default, so SimpleFileCrypter
      // receives it as one byte array that LoadAndDecryptXML can read back.
      using (MemoryStream stream = new MemoryStream())
      {
        XmlSerializer serializer = new XmlSerializer(value.GetType());
        serializer.Serialize(stream, value);
        byte[] data = stream.ToArray();

        // Errors thrown by Serialize above lie outside this try and pass out unwrapped.
        try
        {
          SimpleFileCrypter.SaveAndEncryptData(file, data);
        }
        catch (SolrivexCommonException ex)
        {
          throw new SolrivexCommonException(String.Format("Fehler beim Speichern und Verschlüsseln der Datei '{0}'!", file), ex);
        }
      }
    }
  }
}
