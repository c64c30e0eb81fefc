/*
 * Calls private members of FileDownloadManager by reflection to pin down two rules: how an input
 * file name is matched to a configured document name, and which templates a GKZ and its licence
 * keys get to see.
 */
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using SmartFilesCommon;
using Xunit;

namespace SmartFiles.Tests
{
	/// <summary>The rules that FileDownloadManager applies to a configuration, in this process.</summary>
	public class RuleTests
	{
		/// <summary>
		/// Searches non-public static and instance methods and invokes the match on a fresh
		/// instance. If the name is not found, GetMethod returns null and the call fails here with
		/// a NullReferenceException.
		/// </summary>
		private static object Call(string method, params object[] args)
		{
			return typeof(FileDownloadManager).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance).Invoke(new FileDownloadManager(), args);
		}

		[Fact]
		public void DocumentNamesMatchWithSuffixesAndAsterisks()
		{
			// A '-3' or '[2]' suffix and a change of case still match. The extension must match,
			// and '*' stands for the rest of a name, never for a missing leading part.
			Assert.True((bool)Call("CheckIfEqual", "C_STD-3.xls", "C_STD.xls"));
			Assert.True((bool)Call("CheckIfEqual", "C_STD[2].xls", "C_STD.xls"));
			Assert.True((bool)Call("CheckIfEqual", "c_std.XLS", "C_STD.xls"));
			Assert.False((bool)Call("CheckIfEqual", "C_STD.doc", "C_STD.xls"));
			Assert.True((bool)Call("CheckIfEqual", "Zahnarzt_Praxis.xls", "Zahnarzt*.xls"));
			Assert.False((bool)Call("CheckIfEqual", "Zahnarzt_Praxis.doc", "Zahnarzt*.xls"));
			Assert.False((bool)Call("CheckIfEqual", "Arzt.xls", "Zahnarzt*.xls"));
		}

		private static File Template(string name, string licenseKey, bool visibleWithoutKey, params string[] visibleTo)
		{
			return new File(name, "") { LicenseKey = licenseKey, VisibleWithoutLicenseKey = visibleWithoutKey, ListVisibleTo = new List<string>(visibleTo) };
		}

		private static string[] Visible(params File[] templates)
		{
			// GKZ 12345, with one licence key that fits no template.
			DocumentInformation info = new DocumentInformation(new InputFile("C_STD.xls", ""), new List<File>(templates));
			List<LicenseKey> keys = new List<LicenseKey> { new LicenseKey { Key = "kein passender Schlüssel" } };
			return ((DocumentInformation)Call("GetVisibleDocuments", info, 12345, keys)).Documents.Select(f => f.FileName).ToArray();
		}

		[Fact]
		public void TemplatesAreFilteredByGKZAndLicenceKey()
		{
			// fremd (54321) and versteckt (a key it needs and not visible without one) drop out.
			// gesperrt is kept but moves from first to last place.
			Assert.Equal(new[] { "alle", "prefix", "liste", "gesperrt" }, Visible(
				Template("gesperrt", "LIZENZ", true, "*"),
				Template("alle", null, false, "*"),
				Template("prefix", "", false, "12*"),
				Template("fremd", null, false, "54321"),
				Template("liste", null, false, "99999", "123,456"),
				Template("versteckt", "LIZENZ", false, "*")));
			// One locked template alone is not offered.
			Assert.Empty(Visible(Template("gesperrt", "LIZENZ", true, "*")));
		}
	}
}
