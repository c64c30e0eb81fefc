// Stand-in for the Jet/DAO database engine, which this machine lacks: not the real engine.
// The database at an .mdb path is an SQLite file (Mono.Data.Sqlite), so the code's own SQL runs
// for real; saved queries are SQLite views and linked tables are rows of the table dao_links.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace dao
{
	public enum TableDefAttributeEnum
	{
		dbAttachedTable = 1073741824,
		dbSystemObject = -2147483646
	}

	public class DBEngine
	{
		private readonly Workspaces _workspaces = new Workspaces();
		public Workspaces Workspaces { get { return _workspaces; } }
	}

	public class DBEngineClass : DBEngine { }

	public class Workspaces
	{
		private readonly Workspace _default = new Workspace();
		/// <summary>
		/// Any index gives the one default workspace here, unlike DAO, where an index outside the
		/// collection raises an error.
		/// </summary>
		public Workspace this[object Item] { get { return _default; } }
	}

	public class Workspace
	{
		/// <summary>
		/// Options, ReadOnly and Connect are ignored; the file is always opened read-write through
		/// SQLite.
		/// </summary>
		public Database OpenDatabase(string Name, object Options = null, object ReadOnly = null, object Connect = null)
		{
			return new Database(Name);
		}
	}

	public class Database
	{
		internal const string LinkTable = "dao_links";
		private readonly SqliteConnection _connection;

		public Database(string name)
		{
			if (!System.IO.File.Exists(name.Replace('\\', System.IO.Path.DirectorySeparatorChar)))
				throw new System.IO.FileNotFoundException("Datenbank nicht gefunden", name);
			Name = name;
			// Jet paths are Windows paths; SQLite gets them with this system's separator.
			_connection = new SqliteConnection("Data Source=" + name.Replace('\\', System.IO.Path.DirectorySeparatorChar) + ";Version=3");
			_connection.Open();
		}

		public string Name { get; private set; }

		public Recordset OpenRecordset(string Name, object Type = null, object Options = null, object LockEdit = null)
		{
			// DISTINCTROW is the only Jet SQL word rewritten; any other Jet-only syntax reaches
			// SQLite unchanged.
			string sql = Regex.Replace(Name, @"\bDISTINCTROW\b", "DISTINCT", RegexOptions.IgnoreCase);
			using (SqliteCommand command = new SqliteCommand(sql, _connection))
			using (IDataReader reader = command.ExecuteReader())
			{
				return new Recordset(reader);
			}
		}

		public QueryDefs QueryDefs { get { return new QueryDefs(this); } }

		public TableDefs TableDefs { get { return new TableDefs(this); } }

		internal List<object[]> Rows(string sql, params object[] values)
		{
			List<object[]> rows = new List<object[]>();
			using (SqliteCommand command = new SqliteCommand(sql, _connection))
			{
				for (int i = 0; i < values.Length; i++)
					command.Parameters.AddWithValue("@p" + i, values[i]);
				using (IDataReader reader = command.ExecuteReader())
				{
					while (reader.Read())
					{
						object[] row = new object[reader.FieldCount];
						reader.GetValues(row);
						rows.Add(row);
					}
				}
			}
			return rows;
		}

		public void Close()
		{
			_connection.Dispose();
		}
	}

	public class Recordset
	{
		private readonly List<Field[]> _rows = new List<Field[]>();
		private readonly string[] _names;
		private int _position;

		internal Recordset(IDataReader reader)
		{
			_names = new string[reader.FieldCount];
			for (int i = 0; i < _names.Length; i++)
				_names[i] = reader.GetName(i);
			while (reader.Read())
			{
				Field[] row = new Field[_names.Length];
				for (int i = 0; i < row.Length; i++)
					row[i] = new Field(_names[i], reader.GetValue(i));
				_rows.Add(row);
			}
		}

		public bool EOF { get { return _position >= _rows.Count; } }

		/// <summary>
		/// This is always the full row count, unlike DAO, where a dynaset or snapshot counts only
		/// the records visited until MoveLast.
		/// </summary>
		public int RecordCount { get { return _rows.Count; } }

		public Fields Fields
		{
			get
			{
				if (EOF)
					throw new InvalidOperationException("Kein aktueller Datensatz.");
				return new Fields(_rows[_position]);
			}
		}

		public void MoveFirst() { _position = 0; }
		public void MoveLast() { _position = Math.Max(0, _rows.Count - 1); }
		public void MoveNext() { _position++; }
		public void Close() { _rows.Clear(); }
	}

	public class Fields : IEnumerable
	{
		private readonly Field[] _fields;
		internal Fields(Field[] fields) { _fields = fields; }

		public int Count { get { return _fields.Length; } }

		public Field this[object Item]
		{
			get
			{
				if (Item is string)
				{
					foreach (Field field in _fields)
						if (String.Equals(field.Name, (string)Item, StringComparison.OrdinalIgnoreCase))
							return field;
					throw new ArgumentException("Feld nicht gefunden: " + Item);
				}
				return _fields[Convert.ToInt32(Item)];
			}
		}

		public IEnumerator GetEnumerator() { return _fields.GetEnumerator(); }
	}

	public class Field
	{
		internal Field(string name, object value) { Name = name; Value = value; }
		public string Name { get; private set; }
		public object Value { get; private set; }
	}

	public class QueryDefs
	{
		private readonly Database _db;
		internal QueryDefs(Database db) { _db = db; }

		/// <summary>A saved query by name, or by a Field that holds its name.</summary>
		public QueryDef this[object Item]
		{
			get
			{
				Field field = Item as Field;
				string name = Convert.ToString(field != null ? field.Value : Item);
				if (_db.Rows("SELECT name FROM sqlite_master WHERE type = 'view' AND name = @p0", name).Count == 0)
					throw new ArgumentException("Abfrage nicht gefunden: " + name);
				return new QueryDef(_db, name);
			}
		}
	}

	public class QueryDef
	{
		private readonly Database _db;
		internal QueryDef(Database db, string name) { _db = db; Name = name; }
		public string Name { get; private set; }

		public Recordset OpenRecordset(object Type = null, object Options = null, object LockEdit = null)
		{
			return _db.OpenRecordset("SELECT * FROM [" + Name.Replace("]", "]]") + "]");
		}

		/// <summary>
		/// Does nothing here; there is no object to release.
		/// </summary>
		public void Close() { }
	}

	public class TableDefs : IEnumerable
	{
		private readonly List<TableDef> _tables = new List<TableDef>();

		internal TableDefs(Database db)
		{
			// Access lists its system tables first.
			_tables.Add(new TableDef(db, "MSysObjects", (int)TableDefAttributeEnum.dbSystemObject, "", ""));
			_tables.Add(new TableDef(db, "MSysACEs", (int)TableDefAttributeEnum.dbSystemObject, "", ""));
			bool links = false;
			foreach (object[] row in db.Rows("SELECT name FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%' ORDER BY name"))
			{
				if ((string)row[0] == Database.LinkTable)
					links = true;
				else
					_tables.Add(new TableDef(db, (string)row[0], 0, "", ""));
			}
			if (links)
			{
				foreach (object[] row in db.Rows("SELECT Name, Connect, SourceTableName FROM " + Database.LinkTable + " ORDER BY Name"))
					_tables.Add(new TableDef(db, (string)row[0], (int)TableDefAttributeEnum.dbAttachedTable, Convert.ToString(row[1]), Convert.ToString(row[2])));
			}
		}

		public int Count { get { return _tables.Count; } }

		public TableDef this[object Item]
		{
			get
			{
				if (Item is string)
					return _tables.Find(t => String.Equals(t.Name, (string)Item, StringComparison.OrdinalIgnoreCase));
				return _tables[Convert.ToInt32(Item)];
			}
		}

		public IEnumerator GetEnumerator() { return _tables.GetEnumerator(); }
	}

	public class TableDef
	{
		private readonly Database _db;

		internal TableDef(Database db, string name, int attributes, string connect, string sourceTableName)
		{
			_db = db;
			Name = name;
			Attributes = attributes;
			Connect = connect;
			SourceTableName = sourceTableName;
		}

		public string Name { get; private set; }
		public int Attributes { get; private set; }
		public string Connect { get; set; }
		public string SourceTableName { get; private set; }

		/// <summary>Saves the changed Connect of a linked table.</summary>
		public void RefreshLink()
		{
			// Only the stored Connect row changes; unlike DAO, nothing checks that the new source
			// can be reached.
			_db.Rows("UPDATE " + Database.LinkTable + " SET Connect = @p0 WHERE Name = @p1", Connect, Name);
			Console.WriteLine("DAO: Tabelle {0} neu verknüpft mit {1}", Name, Connect);
		}
	}
}
