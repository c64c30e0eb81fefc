/*
 * Checks Solrivex.IO helpers on files in a TempFolder: copying a tree with progress, when a file
 * copy is needed, MD5 hashing, plain and encrypted XML round trips, deflate round trips, and the
 * UNC and relative path helpers.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Solrivex.Common;
using Solrivex.IO;
using Solrivex.IO.Compression;
using Xunit;

namespace Solrivex.Tests
{
	public class Sample
	{
		public string Name;
		/// <summary>
		/// Initialised, so the object initialiser in the XML test can add to it.
		/// </summary>
		public List<int> Values = new List<int>();
	}

	public class IOTests
	{
		[Fact]
		public void DirectoryCopyCopiesTheTreeAndReportsProgress()
		{
			using (TempFolder temp = new TempFolder())
			{
				temp.File("src/a.txt", "a");
				temp.File("src/sub/b.txt", "b");
				System.IO.Directory.CreateDirectory(temp["src/leer"]);
				List<int> percentages = new List<int>();

				// Two files and one empty folder report exactly 0, 50, 50, 100; the empty folder
				// must still be created.
				Solrivex.IO.Directory.Copy(temp["src"], temp["dst"], false, (s, e) => percentages.Add(e.Percentage));

				Assert.Equal("b", System.IO.File.ReadAllText(temp["dst/sub/b.txt"]));
				Assert.True(System.IO.Directory.Exists(temp["dst/leer"]));
				Assert.Equal(new[] { 0, 50, 50, 100 }, percentages.ToArray());
				// A second copy onto the existing target throws, because the third argument is
				// false.
				Assert.Throws<SolrivexCommonException>(() => Solrivex.IO.Directory.Copy(temp["src"], temp["dst"], false));

				// A trailing separator on the source gives the same tree.
				Solrivex.IO.Directory.Copy(temp["src"] + System.IO.Path.DirectorySeparatorChar, temp["dst2"], false);
				Assert.Equal("b", System.IO.File.ReadAllText(temp["dst2/sub/b.txt"]));
				Assert.True(System.IO.Directory.Exists(temp["dst2/leer"]));
			}
		}

		[Fact]
		public void CopyIsNecessaryForAMissingTargetOrChangedContentWithOverwrite()
		{
			using (TempFolder temp = new TempFolder())
			{
				string source = temp.File("a.txt", "eins");
				string same = temp.File("b.txt", "eins");
				string other = temp.File("c.txt", "zwei");

				// A missing target needs a copy. Different content without an overwrite argument
				// does not. With "TRUE" or "true" (case is ignored) only different content does.
				Assert.True(Solrivex.IO.File.CheckIfFileCopyIsNecessary(source, temp["fehlt.txt"]));
				Assert.False(Solrivex.IO.File.CheckIfFileCopyIsNecessary(source, other));
				Assert.False(Solrivex.IO.File.CheckIfFileCopyIsNecessary(source, same, "TRUE"));
				Assert.True(Solrivex.IO.File.CheckIfFileCopyIsNecessary(source, other, "true"));
			}
		}

		[Fact]
		public void FileHasherHashesByContent()
		{
			using (TempFolder temp = new TempFolder())
			{
				string a = temp.File("a.txt", "eins");
				Assert.Equal(FileHasher.GetMd5FileHash(a), FileHasher.GetMd5FileHash(temp.File("b.txt", "eins")));
				Assert.NotEqual(FileHasher.GetMd5FileHash(a), FileHasher.GetMd5FileHash(temp.File("c.txt", "zwei")));
				// A missing file hashes to "" instead of throwing.
				Assert.Equal("", FileHasher.GetMd5FileHash(temp["fehlt.txt"]));
			}
		}

		[Fact]
		public void XMLSerializerRoundTripsPlainAndEncrypted()
		{
			using (TempFolder temp = new TempFolder())
			{
				Sample sample = new Sample { Name = "Vorlage", Values = { 1, 2 } };

				XMLSerializer.SaveXML(temp["plain.xml"], sample);
				XMLSerializer.SaveAndEncryptXML(temp["secret.xml"], sample);

				Sample plain = (Sample)XMLSerializer.LoadXML(temp["plain.xml"], typeof(Sample));
				Sample secret = (Sample)XMLSerializer.LoadAndDecryptXML(temp["secret.xml"], typeof(Sample));
				Assert.Equal("Vorlage", plain.Name);
				Assert.Equal(new[] { 1, 2 }, secret.Values.ToArray());
				// The encrypted file does not hold the plain text. Broken XML, or a plain file
				// read as encrypted, throws SolrivexCommonException.
				Assert.DoesNotContain("Vorlage", System.IO.File.ReadAllText(temp["secret.xml"]));
				Assert.Throws<SolrivexCommonException>(() => XMLSerializer.LoadXML(temp.File("bad.xml", "<kaputt"), typeof(Sample)));
				Assert.Throws<SolrivexCommonException>(() => XMLSerializer.LoadAndDecryptXML(temp["plain.xml"], typeof(Sample)));
			}
		}

		[Fact]
		public void DeflateCompressorRoundTrips()
		{
			using (TempFolder temp = new TempFolder())
			{
				string text = new string('x', 12000) + "Ende";
				string source = temp.File("a.txt", text);

				DeflateCompressor.CompressFile(source, temp["z/a.deflate"], 5120);
				DeflateCompressor.DecompressFile(temp["z/a.deflate"], temp["out/a.txt"]);

				// 12000 repeated characters must come out smaller than the text.
				Assert.True(new System.IO.FileInfo(temp["z/a.deflate"]).Length < text.Length);
				Assert.Equal(text, System.IO.File.ReadAllText(temp["out/a.txt"]));

				// a target without a directory part lies in the current folder
				string name = "deflate-" + Guid.NewGuid().ToString("N");
				try
				{
					// The deflate and text files go to the current directory; finally removes them
					// even when a check fails.
					DeflateCompressor.CompressFile(source, name + ".deflate");
					DeflateCompressor.DecompressFile(name + ".deflate", name + ".txt");
					Assert.Equal(text, System.IO.File.ReadAllText(name + ".txt"));
				}
				finally
				{
					System.IO.File.Delete(name + ".deflate");
					System.IO.File.Delete(name + ".txt");
				}
			}
		}

		[Fact]
		public void GetUNCPathTurnsDrivePathsIntoAdminShares()
		{
			string machine = Environment.MachineName;
			// A drive path becomes \\machine\X$ plus the rest. A bare letter is upper-cased. "D:\"
			// leaves no trailing backslash. A relative or empty path gives null.
			Assert.Equal(@"\\" + machine + @"\C$\test.txt", Solrivex.IO.Path.GetUNCPath(@"C:\test.txt"));
			Assert.Equal(@"\\" + machine + @"\T$", Solrivex.IO.Path.GetUNCPath("t"));
			Assert.Equal(@"\\" + machine + @"\D$", Solrivex.IO.Path.GetUNCPath(@"D:\"));
			Assert.Null(Solrivex.IO.Path.GetUNCPath(@"relativ\test.txt"));
			Assert.Null(Solrivex.IO.Path.GetUNCPath(""));
		}

		[Fact]
		public void ReplaceRelativePathReplacesOnlyTheLeadingPart()
		{
			// Only a leading ".\" is replaced by the base folder, and '..' is not resolved; a path
			// without a leading ".\" stays as it is.
			Assert.Equal(@"C:\Daten\a\..\b.txt", Solrivex.IO.Path.ReplaceRelativePath(@".\a\..\b.txt", @"C:\Daten\"));
			Assert.Equal(@"a\.\b.txt", Solrivex.IO.Path.ReplaceRelativePath(@"a\.\b.txt", @"C:\Daten\"));
		}
	}
}
