// Stand-in for Microsoft Access (ProgId "Access.Application"), which this machine lacks: it only
// opens a database through the DAO stand-in.
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Access
{
	[ProgId("Access.Application")]
	public class Application
	{
		private string _file;

		public void OpenCurrentDatabase(string filepath, bool Exclusive = false, string bstrPassword = "")
		{
			_file = filepath;
			Console.WriteLine("Access: Datenbank {0} geöffnet", filepath);
		}

		public dao.Database CurrentDb()
		{
			return new dao.Database(_file);
		}
	}
}
