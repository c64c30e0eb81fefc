// Stand-in for Microsoft Word (ProgId "Word.Application"), which this machine lacks: not Word.
// A document is a plain text file: a bookmark is written {Name}, a table row is a line of cells
// between |, a mail merge field is «Field». Each call that changes something prints one line.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Word
{
	/// <summary>
	/// Imitates Word on plain text: Application holds the open documents and the active one,
	/// Document splits the text into paragraphs, tables and bookmark ranges, and Selection, Table
	/// and Cell edit those ranges through Document.Edit and Shift, which move the bookmarks behind
	/// a change.
	/// </summary>
	public enum WdProtectionType { wdNoProtection = -1, wdAllowOnlyRevisions = 0, wdAllowOnlyComments = 1, wdAllowOnlyFormFields = 2 }
	public enum WdMailMergeDestination { wdSendToNewDocument = 0, wdSendToPrinter = 1 }
	public enum WdUnits { wdCharacter = 1, wdStory = 6 }
	public enum WdGoToItem { wdGoToBookmark = -1 }
	public enum WdInformation { wdWithInTable = 12 }
	public enum WdMovementType { wdMove = 0, wdExtend = 1 }
	public enum WdBookmarkSortBy { wdSortByName = 0, wdSortByLocation = 1 }

	[ProgId("Word.Application")]
	public class Application
	{
		private readonly Documents _documents;
		private readonly Selection _selection = new Selection();
		internal Document Active;

		public Application() { _documents = new Documents(this); }

		public bool Visible { get; set; }
		public Documents Documents { get { return _documents; } }
		public Document ActiveDocument { get { return Active; } }
		public Selection Selection { get { _selection.Document = Active; return _selection; } }
		public Windows Windows { get { return new Windows(this); } }
		public Window ActiveWindow { get { return new Window(this, Active); } }

		public void Activate() { }

		/// <summary>
		/// Only prints the name; real Word runs the macro.
		/// </summary>
		public void Run(string MacroName)
		{
			Console.WriteLine("Word: Makro {0} ausgeführt", MacroName);
		}

		/// <summary>
		/// SaveChanges is ignored here and nothing is saved, whereas Word acts on it.
		/// </summary>
		public void Quit(object SaveChanges = null)
		{
			Console.WriteLine("Word: beendet");
			_documents.List.Clear();
			Active = null;
		}

		internal void Open(Document document)
		{
			_documents.List.Add(document);
			Active = document;
		}
	}

	public class Documents
	{
		private readonly Application _app;
		internal readonly List<Document> List = new List<Document>();
		private int _counter;
		internal Documents(Application app) { _app = app; }

		public int Count { get { return List.Count; } }

		/// <summary>A new active document holding the template's text.</summary>
		public Document Add(object Template = null, object NewTemplate = null, object DocumentType = null, object Visible = null)
		{
			// The template is read as plain text, and NewTemplate, DocumentType and Visible are
			// ignored, unlike Word.
			string text = Template == null ? "" : System.IO.File.ReadAllText((string)Template);
			Document document = new Document(_app, "Dokument" + (++_counter), text);
			_app.Open(document);
			Console.WriteLine("Word: {0} aus {1} angelegt", document.Name, Template);
			return document;
		}
	}

	public class Windows
	{
		private readonly Application _app;
		internal Windows(Application app) { _app = app; }

		public Window this[object Index]
		{
			get
			{
				// Only a document name finds a window here, so a number such as 1 fails unless a
				// document has that name; Word also accepts an index number.
				Document document = _app.Documents.List.Find(d => String.Equals(d.Name, Convert.ToString(Index), StringComparison.OrdinalIgnoreCase));
				if (document == null)
					throw new ArgumentException("Kein Fenster " + Index);
				return new Window(_app, document);
			}
		}
	}

	public class Window
	{
		private readonly Application _app;
		private readonly Document _document;
		internal Window(Application app, Document document) { _app = app; _document = document; }

		public void Activate() { _app.Active = _document; }

		public void Close(object SaveChanges = null, object RouteDocument = null)
		{
			_app.Documents.List.Remove(_document);
			_app.Active = _app.Documents.List.Count > 0 ? _app.Documents.List[_app.Documents.List.Count - 1] : null;
			Console.WriteLine("Word: Fenster {0} geschlossen", _document.Name);
		}
	}

	/// <summary>A place in a document: text in a paragraph or table cell, a whole table or a column.</summary>
	public class Range
	{
		internal int Block, Row = -1, Col = -1, Start, Length;
		internal bool WholeTable, WholeColumn;
		internal Document Document;

		internal Range Copy() { return (Range)MemberwiseClone(); }

		public string Text
		{
			get { return Document.Get(this).Substring(Start, Length); }
			set { Document.Edit(this, Start, Length, value); }
		}
	}

	public class Document
	{
		private readonly Application _app;
		internal readonly List<string> Paragraphs = new List<string>();
		internal readonly Dictionary<int, List<List<string>>> Tables = new Dictionary<int, List<List<string>>>();
		internal readonly List<KeyValuePair<string, Range>> Marks = new List<KeyValuePair<string, Range>>();

		internal Document(Application app, string name, string text)
		{
			_app = app;
			Name = name;
			MailMerge = new MailMerge(app, this);
			Bookmarks = new Bookmarks(this);
			Regex bookmark = new Regex(@"\{(\w+)\}");
			foreach (string line in text.Replace("\r\n", "\n").TrimEnd('\n').Split('\n'))
			{
				int block = Paragraphs.Count, row = -1;
				List<string> cells = new List<string> { line };
				if (line.StartsWith("|"))
				{
					if (Tables.ContainsKey(block - 1))
						block--;
					else
						Tables[block] = new List<List<string>>();
					cells = new List<string>(line.Trim().Trim('|').Split('|'));
					Tables[block].Add(cells);
					row = Tables[block].Count - 1;
				}
				if (block == Paragraphs.Count)
					Paragraphs.Add(line);
				for (int c = 0; c < cells.Count; c++)
				{
					string cell = row < 0 ? cells[c] : cells[c].Trim();
					Match m;
					while ((m = bookmark.Match(cell)).Success)
					{
						Marks.Add(new KeyValuePair<string, Range>(m.Groups[1].Value, new Range { Document = this, Block = block, Row = row, Col = row < 0 ? -1 : c, Start = m.Index }));
						cell = cell.Remove(m.Index, m.Length);
					}
					if (row < 0) Paragraphs[block] = cell; else cells[c] = cell;
				}
			}
		}

		public string Name { get; private set; }
		public bool UpdateStylesOnOpen { get; set; }
		public MailMerge MailMerge { get; private set; }
		public Bookmarks Bookmarks { get; private set; }
		public Range Content { get { return new Range { Document = this, Row = -2, Length = ToText().Length }; } }

		private object _template;
		public object AttachedTemplate
		{
			get { return _template; }
			set { _template = value; Console.WriteLine("Word: Vorlage {0} an {1} angehängt", value, Name); }
		}

		/// <summary>
		/// Only prints; the document stays editable and Password is ignored, unlike Word.
		/// </summary>
		public void Protect(WdProtectionType Type, object NoReset = null, object Password = null, object UseIRM = null, object EnforceStyleLock = null)
		{
			Console.WriteLine("Word: {0} geschützt ({1})", Name, Type);
		}

		public void SaveAs(object FileName = null, object FileFormat = null)
		{
			// FileFormat is ignored: the file is always written as this plain text.
			System.IO.File.WriteAllText((string)FileName, ToText());
			Name = Path.GetFileName((string)FileName);
			Console.WriteLine("Word: gespeichert als {0}", FileName);
		}

		internal string ToText()
		{
			StringBuilder sb = new StringBuilder();
			for (int b = 0; b < Paragraphs.Count; b++)
			{
				if (Tables.ContainsKey(b))
					foreach (List<string> row in Tables[b])
						sb.Append("|").Append(String.Join("|", row)).Append("|\n");
				else
					sb.Append(Paragraphs[b]).Append("\n");
			}
			return sb.ToString();
		}

		internal string Get(Range r)
		{
			if (r.Row == -2) return ToText();
			return r.Row < 0 ? Paragraphs[r.Block] : Tables[r.Block][r.Row][r.Col];
		}

		/// <summary>Replaces text in a paragraph or cell; bookmarks behind it move along.</summary>
		internal void Edit(Range r, int start, int length, string text)
		{
			string old = Get(r);
			string now = old.Substring(0, start) + text + old.Substring(start + length);
			if (r.Row < 0) Paragraphs[r.Block] = now; else Tables[r.Block][r.Row][r.Col] = now;
			foreach (KeyValuePair<string, Range> mark in Marks)
			{
				Range m = mark.Value;
				if (m.Block == r.Block && m.Row == r.Row && m.Col == r.Col && m.Start >= start + length && !ReferenceEquals(m, r))
					m.Start += text.Length - length;
			}
		}

		internal void Shift(int block, bool rows, int from, int by)
		{
			foreach (KeyValuePair<string, Range> mark in Marks)
			{
				Range m = mark.Value;
				if (m.Block == block && (rows ? m.Row : m.Col) >= from)
				{
					if (rows) m.Row += by; else m.Col += by;
				}
			}
		}
	}

	public class Bookmark
	{
		internal Bookmark(string name) { Name = name; }
		public string Name { get; private set; }
	}

	public class Bookmarks
	{
		private readonly Document _document;
		internal Bookmarks(Document document) { _document = document; }

		public int Count { get { return _document.Marks.Count; } }
		public WdBookmarkSortBy DefaultSorting { get; set; }
		public bool ShowHidden { get; set; }

		public Bookmark this[object Index]
		{
			get
			{
				if (Index is string)
					return _document.Marks.Exists(m => m.Key == (string)Index) ? new Bookmark((string)Index) : null;
				return new Bookmark(_document.Marks[Convert.ToInt32(Index) - 1].Key);
			}
		}

		/// <summary>Sets the bookmark to the range; one of the same name is replaced.</summary>
		public Bookmark Add(string Name, object Range = null)
		{
			Range range = ((Range)Range).Copy();
			int i = _document.Marks.FindIndex(m => m.Key == Name);
			if (i >= 0)
				_document.Marks[i] = new KeyValuePair<string, Range>(Name, range);
			else
				_document.Marks.Add(new KeyValuePair<string, Range>(Name, range));
			return new Bookmark(Name);
		}
	}

	public class MailMergeDataSource
	{
		public int FirstRecord { get; set; }
		public int LastRecord { get; set; }
	}

	public class MailMerge
	{
		private readonly Application _app;
		private readonly Document _document;
		private string _database, _sql;
		private static int _counter;
		internal MailMerge(Application app, Document document) { _app = app; _document = document; DataSource = new MailMergeDataSource(); }

		public WdMailMergeDestination Destination { get; set; }
		public bool SuppressBlankLines { get; set; }
		public MailMergeDataSource DataSource { get; private set; }
		public int ViewMailMergeFieldCodes { get; set; }

		public void OpenDataSource(string Name, object Format = null, object ConfirmConversions = null, object ReadOnly = null, object LinkToSource = null,
			object AddToRecentFiles = null, object PasswordDocument = null, object PasswordTemplate = null, object Revert = null,
			object WritePasswordDocument = null, object WritePasswordTemplate = null, object Connection = null, object SQLStatement = null,
			object SQLStatement1 = null, object OpenExclusive = null, object SubType = null)
		{
			_database = Name;
			_sql = (string)SQLStatement;
			Console.WriteLine("Word: Datenquelle {0} ({1})", Name, _sql);
		}

		/// <summary>A new active document: the main document once for each record, its «Fields» filled.</summary>
		public void Execute(object Pause = null)
		{
			// Destination, Pause, SuppressBlankLines and the data source's FirstRecord and
			// LastRecord are ignored: every record goes into one new document, where Word honours
			// them.
			string main = _document.ToText();
			StringBuilder merged = new StringBuilder();
			dao.Database db = new dao.DBEngineClass().Workspaces[0].OpenDatabase(_database);
			int records = 0;
			try
			{
				dao.Recordset rs = db.OpenRecordset(_sql);
				for (; !rs.EOF; rs.MoveNext(), records++)
				{
					string copy = main;
					foreach (dao.Field field in rs.Fields)
						copy = copy.Replace("«" + field.Name + "»", Convert.ToString(field.Value));
					merged.Append(copy);
				}
			}
			finally
			{
				db.Close();
			}
			Document document = new Document(_app, "Serienbrief" + (++_counter), merged.ToString());
			_app.Open(document);
			Console.WriteLine("Word: {0} mit {1} Datensätzen erstellt", document.Name, records);
		}
	}

	public class Tables
	{
		private readonly Selection _selection;
		internal Tables(Selection selection) { _selection = selection; }
		public Table this[int Index]
		{
			get
			{
				if (Index != 1 || !_selection.Information(WdInformation.wdWithInTable))
					throw new ArgumentException("Keine Tabelle an dieser Stelle.");
				return new Table(_selection, _selection.Place.Block);
			}
		}
	}

	public class Rows { internal int N; public int Count { get { return N; } } }
	public class Columns { internal int N; public int Count { get { return N; } } }

	public class Table
	{
		private readonly Selection _selection;
		private readonly Document _document;
		private readonly int _block;
		internal Table(Selection selection, int block) { _selection = selection; _document = selection.Document; _block = block; }

		private List<List<string>> Grid { get { return _document.Tables[_block]; } }
		public Rows Rows { get { return new Rows { N = Grid.Count }; } }
		public Columns Columns { get { return new Columns { N = Grid[0].Count }; } }

		public Cell Cell(int Row, int Column)
		{
			if (Row < 1 || Row > Grid.Count || Column < 1 || Column > Grid[Row - 1].Count)
				throw new ArgumentException(String.Format("Die Zelle ({0},{1}) gibt es nicht.", Row, Column));
			return new Cell(_selection, new Range { Document = _document, Block = _block, Row = Row - 1, Col = Column - 1, Length = Grid[Row - 1][Column - 1].Length });
		}

		public void Select() { _selection.Place = new Range { Document = _document, Block = _block, Row = 0, Col = 0, WholeTable = true }; }
	}

	public class Cell
	{
		private readonly Selection _selection;
		private readonly Range _range;
		internal Cell(Selection selection, Range range) { _selection = selection; _range = range; }
		public void Select() { _selection.Place = _range; }
	}

	public class Selection
	{
		internal Document Document;
		internal Range Place;

		private Range At { get { if (Place == null || Place.Document != Document) Place = new Range { Document = Document }; return Place; } }

		public Range Range { get { return At.Copy(); } }

		public void GoTo(object What = null, object Which = null, object Count = null, object Name = null)
		{
			KeyValuePair<string, Range> mark = Document.Marks.Find(m => m.Key == (string)Name);
			if (mark.Key == null)
				throw new ArgumentException("Keine Textmarke " + Name);
			Place = mark.Value.Copy();
		}

		/// <summary>
		/// Type is ignored: this only tells whether the selection lies in a table, while Word
		/// answers each kind of information.
		/// </summary>
		public bool Information(WdInformation Type) { return Document.Tables.ContainsKey(At.Block); }

		public Tables Tables { get { return new Tables(this); } }

		public string Text
		{
			get { return At.WholeTable || At.WholeColumn ? "" : At.Text; }
			set { Range r = At; Document.Edit(r, r.Start, r.Length, value); r.Length = value.Length; }
		}

		/// <summary>Clears a selected table or column, or deletes the selected (or next) characters.</summary>
		public void Delete(object Unit = null, object Count = null)
		{
			Range r = At;
			if (r.WholeTable || r.WholeColumn)
			{
				foreach (List<string> row in Document.Tables[r.Block])
					for (int c = 0; c < row.Count; c++)
						if (r.WholeTable || c == r.Col) row[c] = "";
				foreach (KeyValuePair<string, Range> mark in Document.Marks)
					if (mark.Value.Block == r.Block) mark.Value.Start = 0;
				Console.WriteLine("Word: Tabelle geleert");
				return;
			}
			int length = r.Length > 0 ? r.Length : Math.Min(Convert.ToInt32(Count ?? 1), Document.Get(r).Length - r.Start);
			Document.Edit(r, r.Start, length, "");
			r.Length = 0;
		}

		public void InsertRows(object NumRows = null)
		{
			Range r = At;
			List<List<string>> grid = Document.Tables[r.Block];
			for (int i = 0; i < Convert.ToInt32(NumRows ?? 1); i++)
				grid.Insert(r.Row, new List<string>(System.Linq.Enumerable.Repeat("", grid[r.Row].Count)));
			Document.Shift(r.Block, true, r.Row, Convert.ToInt32(NumRows ?? 1));
			Console.WriteLine("Word: {0} Zeile(n) eingefügt", NumRows ?? 1);
		}

		public void SelectColumn() { At.WholeColumn = true; }

		public void InsertColumns()
		{
			Range r = At;
			foreach (List<string> row in Document.Tables[r.Block])
				row.Insert(Math.Min(r.Col, row.Count), "");
			Document.Shift(r.Block, false, r.Col, 1);
			r.WholeColumn = false;
			Console.WriteLine("Word: Spalte eingefügt");
		}

		public void TypeText(string Text)
		{
			Range r = At;
			Document.Edit(r, r.Start, r.Length, Text);
			r.Start += Text.Length;
			r.Length = 0;
			Console.WriteLine("Word: Text '{0}' eingefügt", Text);
		}

		public void MoveLeft(object Unit = null, object Count = null, object Extend = null)
		{
			Range r = At;
			int count = Math.Min(Convert.ToInt32(Count ?? 1), r.Start);
			r.Start -= count;
			r.Length = Convert.ToInt32(Extend ?? 0) == (int)WdMovementType.wdExtend ? r.Length + count : 0;
		}

		/// <summary>
		/// Unit and Extend are ignored: this always jumps to the document's start, while Word's
		/// default unit is the line.
		/// </summary>
		public void HomeKey(object Unit = null, object Extend = null) { Place = new Range { Document = Document }; }
	}
}
