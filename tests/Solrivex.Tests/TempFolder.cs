/*
 * Gives each test a uniquely named folder under the system temp path, creates it on construction
 * and deletes it with all contents on Dispose.
 */
using System;
using System.IO;

namespace Solrivex.Tests
{
	/// <summary>A temporary folder of a test's own, deleted with the test.</summary>
	public sealed class TempFolder : IDisposable
	{
		public readonly string Path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "solrivex-" + Guid.NewGuid().ToString("N"));

		public TempFolder() { System.IO.Directory.CreateDirectory(Path); }

		/// <summary>
		/// Creates any subfolders named in name first, so nested names such as "zip/x" work.
		/// </summary>
		public string File(string name, string text)
		{
			string file = System.IO.Path.Combine(Path, name);
			System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(file));
			System.IO.File.WriteAllText(file, text);
			return file;
		}

		/// <summary>
		/// Only builds the path; nothing is created.
		/// </summary>
		public string this[string name] { get { return System.IO.Path.Combine(Path, name); } }

		/// <summary>
		/// An IOException during cleanup is swallowed so it cannot fail the test.
		/// </summary>
		public void Dispose() { try { System.IO.Directory.Delete(Path, true); } catch (IOException) { } }
	}
}
