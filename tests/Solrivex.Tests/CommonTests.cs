/*
 * Pins down Solrivex.Common string helpers and NameValuePairList by example: where a substring is
 * cut, which character codes get decoded, how comment markers inside literals are kept, and how
 * pairs with the same name merge.
 */
using System.Collections.Generic;
using Solrivex.Common;
using Xunit;

namespace Solrivex.Tests
{
	public class CommonTests
	{
		[Fact]
		public void ExtractSubstringCutsBetweenSearchAndDelimiter()
		{
			// Matching is case-sensitive unless the fourth argument is true. A missing delimiter
			// gives "", not the rest of the text.
			Assert.Equal("5", StringManipulator.ExtractSubstring("x=[5]", "[", "]"));
			Assert.Equal("Wert", StringManipulator.ExtractSubstring("<a>Wert</A>", "<A>", "</a>", true));
			Assert.Equal("", StringManipulator.ExtractSubstring("<a>Wert</A>", "<A>", "</a>"));
			Assert.Equal("", StringManipulator.ExtractSubstring("x=[5", "[", "]"));
		}

		[Fact]
		public void DecodeHexCodesReplacesEveryCodeAndStopsAtANonNumericOne()
		{
			// Decimal codes are decoded (66 becomes B). A non-numeric code ends the decoding, so
			// the later &#66; stays. A number too large, or 1114112 (0x110000, one past the last
			// Unicode code point), is left as it is.
			Assert.Equal("ABCB", StringManipulator.DecodeHexCodes("A&#66;C&#66;"));
			Assert.Equal("A&#x;&#66;", StringManipulator.DecodeHexCodes("A&#x;&#66;"));
			Assert.Equal("A&#99999999999;", StringManipulator.DecodeHexCodes("A&#99999999999;"));
			Assert.Equal("A&#1114112;", StringManipulator.DecodeHexCodes("A&#1114112;"));
		}

		[Fact]
		public void RemoveCommentsDropsLineAndBlockCommentsButNotMarkersInLiterals()
		{
			List<string> lines = new List<string> {
				"// ganz weg",
				"a = 1; // Rest",
				"b = \"//\"; // Rest",
				"x = \"//\" + \"//y\"; // Rest",
				"",
				"c /* kurz */ = 2;",
				"d = 3; /* lang",
				"mitten",
				"",
				"ende */ e = 4;"
			};
			// A line comment runs to "\n"; text between double quotes is never treated as a
			// comment.
			List<StringAreaIdentifier> comments = new List<StringAreaIdentifier> {
				new StringAreaIdentifier("//", "\n"), new StringAreaIdentifier("/*", "*/") };
			List<StringAreaIdentifier> exceptions = new List<StringAreaIdentifier> { new StringAreaIdentifier("\"", "\"") };

			List<string> result = StringManipulator.RemoveComments(lines, comments, exceptions);

			// Lines that are only comment disappear, the empty line inside the block comment as
			// well, while the empty line outside it stays.
			Assert.Equal(new[] { "a = 1; ", "b = \"//\"; ", "x = \"//\" + \"//y\"; ", "", "c  = 2;", "d = 3; ", " e = 4;" }, result.ToArray());
		}

		[Fact]
		public void NameValuePairListMergesByNameIgnoringCase()
		{
			// A pair with an existing name, in any case, replaces the old one, Description
			// included. The indexer stores a pair under the pair's own name and ignores the key,
			// so "egal" never exists.
			NameValuePairList list = new NameValuePairList();
			list.Add(new NameValuePair("Server", "a", "erster"));
			list.Add(new NameValuePair("SERVER", "b", "zweiter"));
			list["egal"] = new NameValuePair("server", "c");
			list["egal"] = new NameValuePair("Port", "80");

			Assert.Equal(2, list.Count);
			Assert.Equal("c", list["Server"].Value);
			Assert.Equal("", list["Server"].Description);
			Assert.Equal("80", list["port"].Value);
			Assert.Null(list["egal"]);
		}
	}
}
