// Stand-in for Microsoft Access (ProgId "Access.Application"), which this machine lacks: it only
// opens a database through the DAO stand-in, and closes what it opened when it quits.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Access
{
	[ProgId("Access.Application")]
	public class Application
	{
		private string _file;
		private readonly List<dao.Database> _opened = new List<dao.Database>();

		public void OpenCurrentDatabase(string filepath, bool Exclusive = false, string bstrPassword = "")
		{
			_file = filepath;
			Console.WriteLine("Access: Datenbank {0} geöffnet", filepath);
		}

		public dao.Database CurrentDb()
		{
			dao.Database db = new dao.Database(_file);
			_opened.Add(db);
			return db;
		}

		public void Quit(object Option = null)
		{
			_opened.ForEach(db => db.Close());
			Console.WriteLine("Access: beendet");
		}
	}
}
