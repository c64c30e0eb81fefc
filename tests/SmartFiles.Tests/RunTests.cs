using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using SmartFilesCommon;
using Xunit;
using File = System.IO.File;

namespace SmartFiles.Tests
{
	public class RunTests
	{
		[Fact]
		public void AnhaltenRestartsProcessingOnACopyInTheTempFolderWithShow()
		{
			string restarted = null;
			InProgram.Run(GetType(), nameof(Anhalten), folder =>
			{
				string copy = Path.Combine(Path.GetTempPath(), "anhalten-" + Path.GetFileName(folder) + ".xls");
				for (int i = 0; i < 100 && restarted == null; i++, Thread.Sleep(200))
				{
					foreach (string process in Directory.GetDirectories("/proc"))
					{
						string commandLine;
						try { commandLine = File.ReadAllText(Path.Combine(process, "cmdline")).Replace('\0', ' '); }
						catch (Exception) { continue; }
						if (commandLine.Contains(Path.Combine(folder, "SmartFiles.exe") + " " + copy + " -show"))
						{
							restarted = commandLine;
							Process.GetProcessById(int.Parse(Path.GetFileName(process))).Kill();
						}
					}
				}
				Assert.Equal("Eingabe", File.ReadAllText(copy));
				File.Delete(copy);
			});
			Assert.NotNull(restarted);
		}

		static void Anhalten()
		{
			using (Setup setup = new Setup())
			{
				setup.Document("C_STD.xls", setup.Template("brief.doc", Path.Combine(setup.Root, "fehlt"), "*"));
				setup.Publish();
				setup.Server.Answer.Reset();
				using (Ui ui = new Ui(form =>
				{
					if (form.Name != "ProgressScreen")
						return false;
					Ui.Click(form, "buttonAnhalten");
					return true;
				}))
				{
					Setup.Main(setup.Input("anhalten-" + Path.GetFileName(InProgram.Folder) + ".xls", "Eingabe"));
				}
			}
		}
	}
}
