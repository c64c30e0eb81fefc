using System;
using System.IO;
using System.IO.Compression;

namespace Solrivex.IO.Compression
{
	/// <summary>
	/// Class to work with DeflateCompression
	/// </summary>
	public static class DeflateCompressor
	{
		/// <summary>
    /// Komprimiert eine Datei mit DeflateStream über eine Source und Target Datei
		/// </summary>
		/// <param name="sourceFile">Source-Datei</param> kompletter Verzeichnisspfad mit Dateiname
    /// <param name="targetFile">Target-Datei</param> kompletter Verzeichnisspfad mit Dateiname
    public static void CompressFile(string sourceFile, string targetFile)
		{
      // 5120 bytes is the default copy buffer.
      CompressFile(sourceFile, targetFile, 5120);
    }

		/// <summary>
		/// Komprimiert eine Datei mit DeflateStream über eine Source und Target Datei
		/// </summary>
		/// <param name="sourceFile">Source-Datei</param> kompletter Verzeichnisspfad mit Dateiname
    /// <param name="targetFile">Target-Datei</param> kompletter Verzeichnisspfad mit Dateiname
    /// <param name="bufferSize">Buffer-Size in Bytes</param>
    public static void CompressFile(string sourceFile, string targetFile, int bufferSize)
    {
      // Any failed precondition, including a missing source file or a buffer size of zero or less,
      // makes the call do nothing without an error.
      if (sourceFile != null && targetFile != null && sourceFile.Length > 0 && targetFile.Length > 0 && System.IO.File.Exists(sourceFile) && bufferSize > 0)
      {
        //Target Directory prüfen; a target without a directory part lies in the current folder
        string dir = System.IO.Path.GetDirectoryName(targetFile);
        if (dir.Length > 0 && !System.IO.Directory.Exists(dir))
        {
          System.IO.Directory.CreateDirectory(dir);
        }
        
        // Öffnet die Source File Daten
        using (FileStream fsSource = System.IO.File.Open(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read))
        {
          // Komprimiert den Target File über den Deflate Stream
          using (DeflateStream zipStream = new DeflateStream(System.IO.File.Create(targetFile), CompressionMode.Compress, false))
          {
            byte[] fsBytes = new byte[bufferSize];
            
            // Init
            long length = 0;
            int bytesRead = 0;

            // Zu lesende Daten prüfen
            while (fsSource.Length > length)
            {
              // The last read is limited to the bytes left, e.g. length 12000 with buffer 5120
              // reads 5120, 5120, then 1760.
              int compareLength = fsSource.Length < length + bufferSize ? (int)(fsSource.Length - length) : bufferSize;

              // Daten lesen
              bytesRead = fsSource.Read(fsBytes, 0, compareLength);
              // Progress is counted by bytes actually read, so a short read just costs another
              // loop pass.
              length += bytesRead;

              // Raw Daten sichern
              zipStream.Write(fsBytes, 0, bytesRead);
            }
          }
        }
      }
    }

		/// <summary>
		/// Dekomprimiert/Extrahiert ein Deflate Stream File über eine Source und Target Datei
		/// </summary>
		/// <param name="file">Kompletter Verzeichnispfad zu Datei die dekomprimiert werden soll</param>
    public static void DecompressFile(string file, string targetFile)
    {
      // Uses the same 5120-byte default as compression.
      DecompressFile(file, targetFile, 5120);
    }

		/// <summary>
		/// Dekomprimiert/Extrahiert ein Deflate Stream File über eine Source und Target Datei
		/// </summary>
		/// <param name="file">Kompletter Verzeichnispfad zu Datei die dekomprimiert werden soll</param>
		/// <param name="bufferSize">Buffer-Size in Bytes</param>
    public static void DecompressFile(string file, string targetFile, int bufferSize)
    {
      // bufferSize is not checked here, unlike in CompressFile.
      if (file != null && file.Length > 0 && System.IO.File.Exists(file) && targetFile != null && targetFile.Length > 0)
      {
        //Target Directory prüfen
        string dir = System.IO.Path.GetDirectoryName(targetFile);
        if (dir.Length > 0 && !System.IO.Directory.Exists(dir))
        {
          System.IO.Directory.CreateDirectory(dir);
        }
        //File einlesen
        using (FileStream compressedFileStream = System.IO.File.Open(file, FileMode.Open, FileAccess.Read))
        {
          // Dekomprimiert die Datei über den Deflate Stream
          using (DeflateStream deflateStream = new DeflateStream(compressedFileStream, CompressionMode.Decompress, false))
          {
            // X-tracted/Uncompressed Data erstellen
            using (FileStream newFileStream = System.IO.File.Create(targetFile))
            {
              byte[] buffer = new byte[bufferSize];
              int bytesRead = 0;

              // Datei schreiben
              do
              {
                // A read of 0 means the deflate stream has no more output.
                bytesRead = deflateStream.Read(buffer, 0, bufferSize);
                newFileStream.Write(buffer, 0, bytesRead);
              } while (compressedFileStream.Length != compressedFileStream.Position || bytesRead > 0);
            }
          }
        }
      }
    }  
  }
}
