// Stand-in for Microsoft Excel (ProgId "Excel.Application"), which this machine lacks: not Excel.
// A workbook is rows of cells; it is saved as plain tab-separated text. Each call that changes
// something prints one line.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace Microsoft.Office.Interop.Excel
{
	[ProgId("Excel.Application")]
	public class ApplicationClass
	{
		private readonly Workbooks _workbooks;
		private bool _visible;
		internal Workbook Active;

		public ApplicationClass() { _workbooks = new Workbooks(this); }

		public bool Visible
		{
			get { return _visible; }
			set { _visible = value; Console.WriteLine("Excel: {0}", value ? "sichtbar" : "unsichtbar"); }
		}

		public ApplicationClass Application { get { return this; } }
		public bool DisplayAlerts { get; set; }
		public Workbooks Workbooks { get { return _workbooks; } }
		public Workbook ActiveWorkbook { get { return Active; } }
		public Window ActiveWindow { get { return new Window(this, Active); } }
	}

	public class Workbooks
	{
		private readonly ApplicationClass _app;
		internal readonly List<Workbook> List = new List<Workbook>();
		internal Workbooks(ApplicationClass app) { _app = app; }

		/// <summary>Opens a workbook saved by this stand-in (tab-separated text).</summary>
		public Workbook Open(string Filename, object UpdateLinks = null, object ReadOnly = null, object Format = null, object Password = null, object WriteResPassword = null,
			object IgnoreReadOnlyRecommended = null, object Origin = null)
		{
			return Add(Filename, Read(Filename, 1, "\t", false, false));
		}

		/// <summary>Reads a text file into rows of cells, split at the delimiters the flags name.</summary>
		public void OpenText(string Filename, object Origin = null, object StartRow = null, object DataType = null, object TextQualifier = null,
			object ConsecutiveDelimiter = null, object TAB = null, object Semicolon = null, object Comma = null, object Space = null,
			object Other = null, object OtherChar = null, object FieldInfo = null, object TextVisualLayout = null, object DecimalSeparator = null,
			object ThousandsSeparator = null, object TrailingMinusNumbers = null, object Local = null)
		{
			StringBuilder delimiters = new StringBuilder();
			if (Flag(TAB)) delimiters.Append('\t');
			if (Flag(Semicolon)) delimiters.Append(';');
			if (Flag(Comma)) delimiters.Append(',');
			if (Flag(Space)) delimiters.Append(' ');
			// Origin, DataType and FieldInfo are ignored, so every cell stays a string, unlike
			// Excel, which converts by column type.
			if (Flag(Other) && OtherChar != null) delimiters.Append(Convert.ToString(OtherChar));
			// TextQualifier 1 is the double quote, -4142 none.
			Add(Filename, Read(Filename, StartRow == null ? 1 : Convert.ToInt32(StartRow), delimiters.ToString(), Flag(ConsecutiveDelimiter), Convert.ToInt32(TextQualifier ?? 1) == 1));
		}

		private static bool Flag(object value) { return value != null && Convert.ToBoolean(value); }

		private Workbook Add(string file, List<List<string>> rows)
		{
			Workbook workbook = new Workbook { Name = Path.GetFileName(file), Rows = rows };
			List.Add(workbook);
			_app.Active = workbook;
			Console.WriteLine("Excel: {0} geöffnet ({1} Zeilen)", workbook.Name, rows.Count);
			return workbook;
		}

		private static List<List<string>> Read(string file, int startRow, string delimiters, bool consecutive, bool quoted)
		{
			List<List<string>> rows = new List<List<string>>();
			string[] lines = System.IO.File.ReadAllLines(file, Encoding.UTF8);
			for (int l = Math.Max(0, startRow - 1); l < lines.Length; l++)
			{
				List<string> cells = new List<string>();
				StringBuilder cell = new StringBuilder();
				bool inQuotes = false, lastWasDelimiter = false;
				foreach (char c in lines[l])
				{
					if (quoted && c == '"')
						inQuotes = !inQuotes;
					else if (!inQuotes && delimiters.IndexOf(c) >= 0)
					{
						if (!(consecutive && lastWasDelimiter))
						{
							cells.Add(cell.ToString());
							cell.Length = 0;
						}
						lastWasDelimiter = true;
						continue;
					}
					else
						cell.Append(c);
					lastWasDelimiter = false;
				}
				cells.Add(cell.ToString());
				rows.Add(cells);
			}
			return rows;
		}
	}

	public class Workbook
	{
		internal List<List<string>> Rows;
		public string Name { get; internal set; }

		/// <summary>Writes the cells as tab-separated text.</summary>
		public void SaveAs(object Filename = null, object FileFormat = null, object Password = null, object WriteResPassword = null,
			object ReadOnlyRecommended = null, object CreateBackup = null)
		{
			StringBuilder sb = new StringBuilder();
			foreach (List<string> row in Rows)
				sb.Append(String.Join("\t", row)).Append("\n");
			// FileFormat is ignored; the output is always tab-separated UTF-8 text, whatever
			// format Excel would write.
			System.IO.File.WriteAllText((string)Filename, sb.ToString(), new UTF8Encoding(false));
			Name = Path.GetFileName((string)Filename);
			Console.WriteLine("Excel: gespeichert als {0}", Filename);
		}
	}

	public class Window
	{
		private readonly ApplicationClass _app;
		private readonly Workbook _workbook;
		internal Window(ApplicationClass app, Workbook workbook) { _app = app; _workbook = workbook; }

		public void Close(object SaveChanges = null)
		{
			// SaveChanges is ignored, so nothing is ever saved here, unlike Excel, which saves
			// when it is true.
			_app.Workbooks.List.Remove(_workbook);
			_app.Active = _app.Workbooks.List.Count > 0 ? _app.Workbooks.List[_app.Workbooks.List.Count - 1] : null;
			Console.WriteLine("Excel: {0} geschlossen", _workbook.Name);
		}
	}
}
