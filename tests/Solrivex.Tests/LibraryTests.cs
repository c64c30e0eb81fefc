/*
 * Exercises the library's zip, reflection, exception formatting, exception handling, file
 * encryption, salted hash and HTTP download helpers through xUnit facts. Each fact that touches
 * files works inside its own TempFolder. The plugin types give the reflection helpers a concrete
 * class with a direct base class and an interface to find in this test assembly. The exception
 * handler fact replaces a static provider, so it restores it in a finally block.
 */
using System;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using ICSharpCode.SharpZipLib.Zip;
using Solrivex.Common;
using Solrivex.ExceptionHandling;
using Solrivex.Net;
using Solrivex.Reflection;
using Solrivex.Security.Cryptography;
using Solrivex.Zip;
using Xunit;

namespace Solrivex.Tests
{
	public interface IPlugin { }
	public abstract class PluginBase { }
	/// <summary>
	/// Plugin derives directly from PluginBase and implements IPlugin, so it is the type both
	/// AssemblyHelper lookups are expected to instantiate.
	/// </summary>
	public class Plugin : PluginBase, IPlugin { }

	public class LibraryTests
	{
		[Fact]
		public void ZipFilesThenUnzipFileRestoresTheFiles()
		{
			using (TempFolder temp = new TempFolder())
			{
				string a = temp.File("a.txt", "eins");
				string b = temp.File("b.txt", "zwei");

				// The third path does not exist, yet both real files are expected in the archive
				// afterwards. The archive goes into a "zip" subfolder that was never created.
				ZipProvider.ZipFiles(temp["zip/pack.zip"], new[] { a, b, temp["fehlt.txt"] });
				ZipProvider.UnzipFile(temp["zip/pack.zip"], null, temp["out"]);
				// With no target folder, the extracted content is expected next to the archive as
				// zip/einzeln.txt, holding b's text.
				ZipProvider.UnzipFile(temp["zip/pack.zip"], "einzeln.txt");

				Assert.Equal("eins", System.IO.File.ReadAllText(temp["out/a.txt"]));
				Assert.Equal("zwei", System.IO.File.ReadAllText(temp["out/b.txt"]));
				Assert.Equal("zwei", System.IO.File.ReadAllText(temp["zip/einzeln.txt"]));
				// Checks that the archive name does not get a second .zip extension appended.
				Assert.False(System.IO.File.Exists(temp["zip/pack.zip.zip"]));
			}
		}

		[Fact]
		public void UnzipFileRefusesAnEntryOutsideTheTarget()
		{
			using (TempFolder temp = new TempFolder())
			{
				// Builds an archive by hand whose single entry name climbs one level above any
				// extraction folder.
				using (ZipOutputStream zip = new ZipOutputStream(System.IO.File.Create(temp["evil.zip"])))
				{
					zip.PutNextEntry(new ZipEntry("../draussen.txt"));
					byte[] data = Encoding.UTF8.GetBytes("boese");
					zip.Write(data, 0, data.Length);
				}

				// Extraction must fail as a SolrivexCommonException wrapping an
				// InvalidOperationException, and nothing may be written to the parent of out.
				SolrivexCommonException ex = Assert.Throws<SolrivexCommonException>(() => ZipProvider.UnzipFile(temp["evil.zip"], null, temp["out"]));
				Assert.IsType<InvalidOperationException>(ex.InnerException);
				Assert.False(System.IO.File.Exists(temp["draussen.txt"]));
			}
		}

		[Fact]
		public void AssemblyHelperCreatesTheMatchingType()
		{
			// The test assembly itself holds the Plugin types searched below.
			string path = typeof(Plugin).Assembly.Location;

			Assert.IsType<Plugin>(AssemblyHelper.CreateObjectHavingDirectBaseType(path, typeof(PluginBase)));
			Assert.IsType<Plugin>(AssemblyHelper.CreateObjectImplementingInterface(path, typeof(IPlugin)));
			// No type here implements IFormattable, so null is expected rather than an exception.
			// A missing file or an empty path, by contrast, must throw.
			Assert.Null(AssemblyHelper.CreateObjectImplementingInterface(path, typeof(IFormattable)));
			Assert.Throws<SolrivexCommonException>(() => AssemblyHelper.CreateObjectHavingDirectBaseType(path + ".fehlt", typeof(PluginBase)));
			Assert.Throws<SolrivexCommonException>(() => AssemblyHelper.CreateObjectImplementingInterface("", typeof(IPlugin)));
		}

		[Fact]
		public void ObjectHelperFindsInheritedInterfaces()
		{
			Assert.True(ObjectHelper.ImplementsInterface(new Plugin(), typeof(IPlugin)));
			Assert.False(ObjectHelper.ImplementsInterface(new Plugin(), typeof(IDisposable)));
			// A null object is expected to report false rather than throw.
			Assert.False(ObjectHelper.ImplementsInterface(null, typeof(IPlugin)));
		}

		[Fact]
		public void ExceptionFormatterListsTheInnermostCauseFirst()
		{
			Exception exc;
			// Thrown and caught so the exception carries a stack trace for the formatter.
			try { throw new SolrivexCommonException("außen", new IOException("innen")); }
			catch (Exception e) { exc = e; }

			string text = ExceptionFormatter.FormatException(exc);

			Assert.StartsWith("Exception: 'außen' - aufgetreten am ", text);
			// Details list the chain innermost first, then each outer exception prefixed with "-
			// ", each as message plus full type name, separated by CRLF.
			Assert.Contains("Details:\r\n'innen' - System.IO.IOException\r\n-  'außen' - Solrivex.Common.SolrivexCommonException\r\nStack Trace: ", text);
			Assert.Equal("", ExceptionFormatter.FormatException(null));
		}

		[Fact]
		public void ExceptionHandlerAsksTheUserResponseProvider()
		{
			string[] seen = null;
			// Records the arguments the handler passes so the caption, message, detail and option
			// set can be checked.
			ExceptionHandler.UserResponseProvider = (caption, text, detail, options) =>
			{
				seen = new[] { caption, text, detail, options.ToString() };
				return ExceptionHandlerResult.Retry;
			};
			try
			{
				Exception e = new IOException("Platte voll");
				Assert.Equal(ExceptionHandlerResult.Retry, ExceptionHandler.HandleException(e, ExceptionHandlerOptions.AbortRetry));
				// Without custom text, the exception message serves as both text and detail under
				// a fixed caption.
				Assert.Equal(new[] { "Allgemeiner Fehler", "Platte voll", "Platte voll", "AbortRetry" }, seen);
				// A custom text replaces only the shown message, and the detail stays the
				// exception's message.
				ExceptionHandler.HandleException(e, "Bitte prüfen", ExceptionHandlerOptions.RetryIgnore);
				Assert.Equal(new[] { "Allgemeiner Fehler", "Bitte prüfen", "Platte voll", "RetryIgnore" }, seen);
			}
			finally
			{
				ExceptionHandler.UserResponseProvider = null;
			}
			// Setting null is expected to fall back to some provider rather than leave none.
			Assert.NotNull(ExceptionHandler.UserResponseProvider);
		}

		[Fact]
		public void SimpleFileCrypterRefusesAWrongOrDamagedFile()
		{
			using (TempFolder temp = new TempFolder())
			{
				byte[] data = Encoding.UTF8.GetBytes("<Konfiguration/>");
				SimpleFileCrypter.SaveAndEncryptData(temp["a.bin"], data);
				Assert.Equal(data, SimpleFileCrypter.LoadAndDecryptData(temp["a.bin"]));

				byte[] damaged = System.IO.File.ReadAllBytes(temp["a.bin"]);
				// Flips one bit of byte 40 in the encrypted copy. The copy must then be rejected,
				// as must a plain text file and a path that does not exist.
				damaged[40] ^= 1;
				System.IO.File.WriteAllBytes(temp["b.bin"], damaged);

				Assert.Throws<SolrivexCommonException>(() => SimpleFileCrypter.LoadAndDecryptData(temp["b.bin"]));
				Assert.Throws<SolrivexCommonException>(() => SimpleFileCrypter.LoadAndDecryptData(temp.File("c.bin", "kein Geheimnis")));
				Assert.Throws<SolrivexCommonException>(() => SimpleFileCrypter.LoadAndDecryptData(temp["fehlt.bin"]));
			}
		}

		[Fact]
		public void VerifyHashAcceptsOnlyTheTextWithItsSalt()
		{
			// Builds the stored form the hasher is expected to read: SHA-256 over the 6 UTF-8 text
			// bytes followed by the 8 salt bytes (14 bytes), then the 32-byte hash followed by the
			// salt (40 bytes), Base64-encoded.
			byte[] salt = { 1, 2, 3, 4, 5, 6, 7, 8 };
			byte[] plain = Encoding.UTF8.GetBytes("geheim");
			byte[] salted = new byte[plain.Length + salt.Length];
			plain.CopyTo(salted, 0);
			salt.CopyTo(salted, plain.Length);
			byte[] hash = SHA256.Create().ComputeHash(salted);
			byte[] hashWithSalt = new byte[hash.Length + salt.Length];
			hash.CopyTo(hashWithSalt, 0);
			salt.CopyTo(hashWithSalt, hash.Length);
			string stored = Convert.ToBase64String(hashWithSalt);

			Assert.True(SimpleHasherWithSalt.VerifyHash("geheim", stored));
			// A change of case alters the hash. A string that is not valid Base64 must yield
			// false, not an exception.
			Assert.False(SimpleHasherWithSalt.VerifyHash("Geheim", stored));
			Assert.False(SimpleHasherWithSalt.VerifyHash("geheim", "kein Hash"));
		}

		[Fact]
		public void HttpFileDownloaderSavesWhatTheServerServes()
		{
			// A random port in 18000 to 18999 lowers the chance of clashing with another listener.
			int port = 18000 + new Random().Next(1000);
			string prefix = "http://localhost:" + port + "/";
			using (HttpListener listener = new HttpListener())
			using (TempFolder temp = new TempFolder())
			{
				listener.Prefixes.Add(prefix);
				listener.Start();
				Thread server = new Thread(() =>
				{
					// Serves exactly two requests, matching the two downloads below. /fehlt
					// answers 404, and any other path answers 200 with a body naming the path.
					for (int i = 0; i < 2; i++)
					{
						HttpListenerContext context = listener.GetContext();
						byte[] body = Encoding.UTF8.GetBytes("Inhalt von " + context.Request.Url.AbsolutePath);
						context.Response.StatusCode = context.Request.Url.AbsolutePath == "/fehlt" ? 404 : 200;
						context.Response.OutputStream.Write(body, 0, body.Length);
						context.Response.Close();
					}
				});
				// Background thread, so a GetContext that never returns cannot keep the process
				// alive.
				server.IsBackground = true;
				server.Start();
				// The target already holds text, so the assert shows the download replaced it.
				string target = temp.File("ziel.txt", "alt");

				new HttpFileDownloader().Download(new Uri(prefix + "konfig.zip"), target, false);

				Assert.Equal("Inhalt von /konfig.zip", System.IO.File.ReadAllText(target));
				Assert.Throws<SolrivexCommonException>(() => new HttpFileDownloader().Download(new Uri(prefix + "fehlt"), temp["b.txt"], false));
				// Waits at most five seconds for the server thread to finish.
				server.Join(5000);
			}
		}
	}
}
