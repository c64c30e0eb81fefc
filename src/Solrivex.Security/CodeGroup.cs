using System;
using System.Collections;
using System.Security;
using System.Security.Policy;

namespace Solrivex.Security
{
	/// <summary>
	/// Richtet die Code-Gruppe ein, die dem Programmverzeichnis volles Vertrauen gibt
	/// </summary>
	public static class CodeGroup
	{
		private const string GroupName = "SOLRIVEX";

		/// <summary>
		/// Fügt der Maschinen-Richtlinie einmalig eine Gruppe hinzu, die dem Programmverzeichnis voll vertraut
		/// </summary>
		public static void CreateSOLRIVEXCodeGroup()
		{
			IEnumerator levels = SecurityManager.PolicyHierarchy();
			while (levels.MoveNext())
			{
				PolicyLevel level = (PolicyLevel)levels.Current;
				if (level.Label != "Machine")
					continue;

				foreach (System.Security.Policy.CodeGroup child in level.RootCodeGroup.Children)
				{
					if (child.Name == GroupName)
						return;
				}

				string folder = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('\\', '/');
				UnionCodeGroup group = new UnionCodeGroup(
					new UrlMembershipCondition(new Uri(folder).AbsoluteUri + "/*"),
					new PolicyStatement(level.GetNamedPermissionSet("FullTrust")));
				group.Name = GroupName;
				group.Description = "Volles Vertrauen für " + folder;
				level.RootCodeGroup.AddChild(group);
				SecurityManager.SavePolicy();
				return;
			}
		}
	}
}
