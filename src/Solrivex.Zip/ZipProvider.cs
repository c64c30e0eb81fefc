/*
 * Creates zip archives from lists of files and extracts archives to disk, using SharpZipLib
 * streams. ZipFiles skips files that do not exist and stores each remaining file as an entry named
 * only by its file name. The UnzipFile overloads all lead to the three-argument version, which
 * reads from a temporary copy of the archive and sends entry-named paths through GetEntryPath,
 * which rejects paths outside the target directory. Errors in both directions are rethrown as
 * SolrivexCommonException, with the original exception kept as the inner one.
 */
using System;
using ICSharpCode.SharpZipLib.Zip;
using Solrivex.Common;
using Solrivex.IO;

namespace Solrivex.Zip
{
	/// <summary>
	/// This class provides functionality for zipping/unzipping files.
	/// (It wraps the ICSharpCode.SharpZipLib.)
	/// </summary>
	public static class ZipProvider
	{
		public static void ZipFiles(string zipFileName, string[] filesToZip)
		{			
			System.Collections.Generic.List<string> existingFiles = new System.Collections.Generic.List<string>();
			foreach (string fileToZip in filesToZip) 
				if (System.IO.File.Exists(fileToZip))
					existingFiles.Add(fileToZip);

			// With an empty archive name, or when none of the listed files exist, nothing is
			// written and no error is raised.
			if (zipFileName.Length>0 && existingFiles.Count>0) {
				try {
					System.Diagnostics.Trace.WriteLine(string.Format("Creating {0}", zipFileName));
				
					string targetPath = System.IO.Path.GetDirectoryName(zipFileName);
					// A bare name such as "a.zip" has an empty directory part, so it is placed in
					// the current directory and the name is made absolute.
					if (targetPath.Length == 0) {
						targetPath = System.IO.Directory.GetCurrentDirectory();
						zipFileName = System.IO.Path.Combine(targetPath, zipFileName);
					}
					Solrivex.IO.Directory.CreateDirectoryIfNotExists(targetPath);
					
					using (ZipOutputStream zipStream = new ZipOutputStream(System.IO.File.Create(zipFileName))) {
						// One buffer is reused for every file in the archive.
						byte[] buffer = new byte[4096];
        				foreach (string fileToZip in existingFiles) {
        					System.Diagnostics.Trace.WriteLine(string.Format("Adding {0}", fileToZip));
        					
							// add to zip
							ZipEntry fileEntry = new ZipEntry(System.IO.Path.GetFileName(fileToZip));
							zipStream.PutNextEntry(fileEntry);
						  
							// read file and write to Zip; the file is closed on a failure too
							using (System.IO.FileStream fileStream = System.IO.File.OpenRead(fileToZip)) {
								int bytesRead;
								while ((bytesRead = fileStream.Read(buffer, 0, buffer.Length)) > 0) {
									System.Diagnostics.Trace.Write(".");
									zipStream.Write(buffer, 0, bytesRead);
								}
							}
        					
							System.Diagnostics.Trace.WriteLine("");
						}
						zipStream.Close();
					}
				}
				catch (Exception ex) {
					string message = string.Format("Fehler beim Erstellen des Zip-Files '{0}'!", zipFileName);
					throw new SolrivexCommonException(message, ex);
				}				
			}	
		}
		
		public static void UnzipFile(string zipFile)
		{
			// With both optional arguments null, every entry keeps its own name and goes into the
			// archive's directory.
			UnzipFile(zipFile, null, null);
		}
		
		public static void UnzipFile(string zipFile, string targetFileName)
		{
			UnzipFile(zipFile, targetFileName, null);
		}
		
		public static void UnzipFile(string zipFile, string targetFileName, string targetDirectory)
		{
			try {
				// icsharp.ziplib hat eine sehr ineffizienze ReadFully-Methode verwendet,
				// daher copiere ich zuerst das Zipfile
				string zipFileCopy = zipFile + ".zip";
				// A copy left behind by an earlier failed call is removed first, because File.Copy
				// without overwrite fails when the target exists.
				Solrivex.IO.File.Delete(zipFileCopy);
				System.IO.File.Copy(zipFile, zipFileCopy);
				
				string  targFileName = GetFilledValue(targetFileName, null);
				string targDirName = GetFilledValue(targetDirectory, Solrivex.IO.Path.GetDirectoryName(zipFile));  // als Defaultwert wird das Verzeichnis des Zip-Files verwendet
								
				System.IO.Directory.CreateDirectory(targDirName);
				using (ZipInputStream zipInputStream = new ZipInputStream(System.IO.File.OpenRead(zipFileCopy))) {
				    ZipEntry theEntry = zipInputStream.GetNextEntry();
					while (theEntry!=null) {
						if (theEntry.IsDirectory) {
							string directoryName = GetEntryPath(targDirName, theEntry.Name);
							System.IO.Directory.CreateDirectory(directoryName);
						}
						else {
							// When targetFileName is given, every file entry is written to that
							// one path, and FileMode.Create truncates it each time, so only the
							// last file entry remains.
							string entryFilePath = (targFileName==null ? GetEntryPath(targDirName, theEntry.Name) : System.IO.Path.Combine(targDirName, targFileName));
							Solrivex.IO.Directory.CreateDirectoryIfNotExists(System.IO.Path.GetDirectoryName(entryFilePath));
							
							using (System.IO.FileStream fileStream = System.IO.File.Open(entryFilePath, System.IO.FileMode.Create)) {
								// An entry with a size of zero still produces an empty file.
								if (theEntry.Size != 0) {
									int size;
									byte[] buffer = new byte[4096];			// da die Files nicht gross sind, ist es kein Flaschenhals, wenn die Blocks klein sind
									// ZipInputStream.Read returns 0 at the end of the current
									// entry, so the loop stops at the entry boundary.
									while ((size=zipInputStream.Read(buffer, 0, buffer.Length)) > 0) {
										fileStream.Write(buffer, 0, size);
									}					
								}
								fileStream.Close();
							}	
						}
						theEntry = zipInputStream.GetNextEntry();
					}
				}
				
				// The copy is deleted only on success; after an exception it stays until the next
				// call removes it.
				Solrivex.IO.File.Delete(zipFileCopy);
			}
			catch (Exception ex) {
				string message = string.Format("Fehler beim Entzippen der Datei '{0}'!", zipFile);
				throw new SolrivexCommonException(message, ex);
			}
		}
		
		
		private static string GetEntryPath(string baseDirectory, string entryName)
		{
			string basePath = System.IO.Path.GetFullPath(baseDirectory);
			string fullPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(basePath, entryName));
			// The trailing separator stops a sibling folder from passing, so base "C:\out" rejects
			// "C:\outside\x" but accepts "C:\out\x". The comparison ignores case.
			string basePrefix = basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) ? basePath : basePath + System.IO.Path.DirectorySeparatorChar;
			if (!fullPath.StartsWith(basePrefix, StringComparison.OrdinalIgnoreCase) && !string.Equals(fullPath, basePath, StringComparison.OrdinalIgnoreCase))
				throw new InvalidOperationException(string.Format("Der Eintrag '{0}' liegt ausserhalb des Zielverzeichnisses!", entryName));
			return fullPath;
		}
		
		private static string GetFilledValue(string value, string defaultValue)
		{
			// Null and empty both fall back to the default value, so an empty targetDirectory also
			// means the archive's directory.
			if (value==null || value.Length==0 || value=="")
				return defaultValue;
			else
				return value;
		}
		
	}
}
