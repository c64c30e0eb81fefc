using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Solrivex.Share
{
	/// <summary>
	/// Wandelt Laufwerkspfade in Freigabepfade (UNC)
	/// </summary>
	public static class ShareCollection
	{
		[DllImport("mpr.dll", CharSet = CharSet.Unicode)]
		private static extern int WNetGetConnection(string localName, StringBuilder remoteName, ref int length);

		/// <summary>
		/// 'C:\test.txt' wird zu '\\RECHNER\C$\test.txt', ein Pfad auf einem verbundenen Netzlaufwerk
		/// zu seinem Freigabepfad; jeder andere Pfad kommt unverändert zurück
		/// </summary>
		public static string PathToUnc(string path)
		{
			if (path == null || path.Length < 2 || path[1] != ':' || !Char.IsLetter(path[0]))
				return path;

			string drive = path.Substring(0, 2);
			string rest = path.Substring(2);
			string share = GetNetworkShare(drive);
			if (share != null)
				return share + rest;

			return String.Format(@"\\{0}\{1}${2}", Environment.MachineName, Char.ToUpper(drive[0]), rest);
		}

		/// <summary>
		/// Freigabe hinter einem verbundenen Netzlaufwerk, oder null
		/// </summary>
		private static string GetNetworkShare(string drive)
		{
			try
			{
				StringBuilder remoteName = new StringBuilder(512);
				int length = remoteName.Capacity;
				if (WNetGetConnection(drive, remoteName, ref length) == 0)
					return remoteName.ToString().TrimEnd('\\');
			}
			catch (DllNotFoundException) { }
			catch (EntryPointNotFoundException) { }
			return null;
		}
	}
}
