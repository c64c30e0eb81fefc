using System;
using System.Collections.Generic;
using System.Text;

namespace Solrivex.Common
{
	public static class StringManipulator
	{
		/// <summary>
		/// Erfasst einen Substring
		/// </summary>
		public static String ExtractSubstring(String value, String search, String delimiter)
		{
			return StringManipulator.ExtractSubstring(value, search, delimiter, false);
		}

		/// <summary>
		/// Erfasst einen Substring
		/// </summary>
		public static String ExtractSubstring(String value, String search, String delimiter, Boolean ignoreCase)
		{
			// Kept so the result is cut from the original casing even when the search runs on
			// upper-cased copies.
			String originalValue = value;

			if (value==null || search==null || delimiter==null)
				return "";

			if (value.Length==0 || search.Length==0 || delimiter.Length==0)
				return "";
			
			if(ignoreCase)
			{
				// Upper-casing keeps lengths for ordinary text, so positions found here are reused
				// on originalValue.
				value = value.ToUpper();
				search = search.ToUpper();
				delimiter = delimiter.ToUpper();
			}
			
			Int32 start = value.IndexOf(search);
			
			if(start != -1)
			{
				// Skips past the search token, e.g. value "x=[5]", search "[", delimiter "]" gives
				// start 3, end 4, result "5".
				start += search.Length;
				Int32 end = value.IndexOf(delimiter, start);
				
				if(end != -1)
				{
					return originalValue.Substring(start, end - start);
				}
			}

			return "";
		}

		public static string GetSubstring(string value, string search)
		{
			// Returns the text before the first match, or the whole value when there is none; a
			// null value throws.
			int pos = value.IndexOf(search);
			if (pos != -1)
			{
				return value.Substring(0, pos);
			}
			return value;
		}

		public static string GetSubstringRest(string value, string search)
		{
			// Returns the text after the first match, or "" when there is none.
			int pos = value.IndexOf(search);
			if (pos != -1)
			{
				pos += search.Length;
				return value.Substring(pos);
			}
			return "";
		}

		/// <summary>
		/// Ersetzt numerische Zeichencodes (z.B. &amp;#65;) durch die Zeichen
		/// </summary>
		public static String DecodeHexCodes(String value)
		{
			return DecodeHexCodes(value, "&#", ";");
		}

		/// <summary>
		/// Ersetzt numerische Zeichencodes durch die Zeichen
		/// </summary>
		public static String DecodeHexCodes(String value, String start, String delimiter)
		{
			// Returns the input unchanged when it is null or holds no start token.
			if (value!=null && value.IndexOf(start)!=-1)
			{
				StringBuilder strValue = new StringBuilder(value.Length);
				strValue.Append(value);
				String search;

				do
				{
					// Each pass decodes the first code and Replace removes every copy of it, so
					// the loop ends once no code remains, e.g. "A&#66;C" becomes "ABC".
					search = ExtractSubstring(strValue.ToString(), start, delimiter);

					if (search.Length > 0)
					{
						try
						{
							// The number is parsed as decimal; a non-numeric code, or one that is no
							// character, stops all decoding and leaves the rest as found.
							strValue = strValue.Replace(String.Format("{0}{1}{2}", start, search, delimiter), Char.ConvertFromUtf32(Int32.Parse(search)));
						}
						catch (FormatException)
						{
							break;
						}
						catch (OverflowException)
						{
							break;
						}
						catch (ArgumentOutOfRangeException)
						{
							break;
						}
					}
				} while (search.Length > 0);

				return strValue.ToString();
			}
			return value;
		}

		/// <summary>
		/// Works in place on lines, deleting and rewriting entries, and returns the same list.
		/// Comment markers found inside exception areas such as string literals are kept.
		/// </summary>
		public static List<String> RemoveComments(List<String> lines, List<StringAreaIdentifier> comments, List<StringAreaIdentifier> exceptions)
		{
			try
			{
				Int32 start = -1;
				Int32 end = -1;
				Int32 offset = 0;
				Int32 exceptionLine = 0;

				StringAreaIdentifier sai = null;				
				StringAreaIdentifier saiEx = null;

				for (Int32 i = 0; i < lines.Count; i++)
				{
					// offset only carries over when the same line is re-scanned after an exception
					// area.
					if (offset > 0 && exceptionLine != i)
						offset = 0;

					String line = lines[i];

					if (start == -1)
					{
						if (saiEx != null)
						{
							if (line.Length > 0)
							{
								// Inside an open exception area, searches for its closing
								// delimiter from offset and re-scans this line after it; lines
								// without it are skipped.
								Int32 exEnd = line.IndexOf(saiEx.Delimiter, offset);

								if (exEnd != -1)
								{
									saiEx = null;
									offset = exEnd + 1;
									exceptionLine = i;
									// Decrementing i re-runs this line with the new offset.
									i--;
								}
							}
							continue;
						}

						Int32 firstEx = FindFirstBeginStringToken(out saiEx, exceptions, line.Substring(offset)) + offset;
						Int32 firstCom = FindFirstBeginStringToken(out sai, comments, line, offset);
						sai = null;

						// If comment and exception were found, and it DOES really start with the exception
						// skip this exception and continue with the next one
						// eg: 
						// a = "#"; // my text
						// the '#' is part of the string 'a', and not a real comment
						if ((firstCom == -1 || firstCom > firstEx) && saiEx != null)
						{
							offset = firstEx+1;
							exceptionLine = i;
							i--;
							continue;
						}
						
						saiEx = null;
					}

					if (saiEx == null)
					{
						if (start == -1)
						{
							start = FindFirstBeginStringToken(out sai, comments, line, offset);

							if (start != -1)
							{
								// A delimiter ending in "\n" marks a comment that runs to end of
								// line: a line starting with it is removed, otherwise cut at the
								// marker.
								if (sai.Delimiter.EndsWith("\n"))
								{
									if (start == 0)
									{
										lines.RemoveAt(i);
										start = end = -1;
										i--;
									}
									else
									{
										lines[i] = line.Substring(0, start);
										start = end = -1;
									}
								}
								else
								{
									// Searches after the start token, so a delimiter equal to it
									// or standing before it is not taken for the end.
									end = line.IndexOf(sai.Delimiter, start + sai.Start.Length);

									if (end != -1)
									{
										// the one-line-comment will be removed here
										Int32 del = sai.Delimiter.EndsWith("\n") ? 0 : sai.Delimiter.Length;
										lines[i] = line.Remove(start, end - start + del);
										start = end = -1;
										i--;
										saiEx = null;
									}
									else
										lines[i] = line.Remove(start, line.Length - start);
								}
							}
						}
						else
						{
							end = line.IndexOf(sai.Delimiter);

							if (end != -1)
							{
								Int32 del = sai.Delimiter.EndsWith("\n") ? 0 : sai.Delimiter.Length;
								// Inside a multi-line comment, keeps only the text after the
								// closing delimiter and re-scans it.
								lines[i] = line.Substring(end + del);
								start = end = -1;
								i--;
							}
							else
							{
								// Lines wholly inside a multi-line comment are dropped.
								lines.RemoveAt(i);
								i--;
							}
						}
					}
				}

				return lines;
			}
			catch(Exception ex)
			{
				// Any failure is wrapped with its message and original exception.
				throw new SolrivexCommonException(String.Format("Unerwarteter Fehler in Solrivex.Common.StringManipulator.RemoveComments: {0}", ex.Message), ex);
			}
		}

		private static Int32 FindFirstBeginStringToken(out StringAreaIdentifier comment, List<StringAreaIdentifier> comments, String line)
		{
			return FindFirstBeginStringToken(out comment, comments, line, 0);
		}

		/// <summary>
		/// Returns the earliest position at or after offset of any start token and sets comment to
		/// it; -1 and null when none. On ties the first identifier in the list wins.
		/// </summary>
		private static Int32 FindFirstBeginStringToken(out StringAreaIdentifier comment, List<StringAreaIdentifier> comments, String line, Int32 offset)
		{
			Int32 firstPos = -1;
			comment = null;

			foreach (StringAreaIdentifier identifier in comments)
			{
				Int32 pos = line.IndexOf(identifier.Start, offset);

				if (pos != -1)
				{
					if (pos < firstPos || firstPos == -1)
					{
						comment = identifier;
						firstPos = pos;
					}
				}
			}

			return firstPos;
		}
	}
}
