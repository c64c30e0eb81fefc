using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using SmartFilesCommon;
using Xunit;
using File = System.IO.File;

namespace SmartFiles.Tests
{
	public class ErrorTests
	{
		[Fact]
		public void NotConfiguredDocumentShowsExceptionFormWithDetailsSavedAndLogged() { InProgram.Run(GetType(), nameof(NotConfigured)); }

		static void NotConfigured()
		{
			using (Setup setup = new Setup())
			{
				setup.Document("Anderes.xls", setup.Template("x.doc", "%#CONFIGFOLDER#%/x.zip", "*"));
				setup.Publish();
				string saved = Path.Combine(setup.Root, "fehler.txt");
				bool pressed = false;
				using (Ui ui = new Ui(form =>
				{
					if (form.Name == "ExceptionForm" && !pressed)
					{
						Ui.Click(form, "buttonDetails");
						Assert.Equal(324, form.Height);
						Ui.Press(form, "buttonSave");
						pressed = true;
					}
					else if (form.Name == "ExceptionForm" && File.Exists(saved))
					{
						Ui.Click(form, "buttonOK");
						return true;
					}
					return Ui.SaveAs(form, saved);
				}))
				{
					Setup.Main(setup.Input("C_STD.xls", "x"));
					Assert.Contains(ui.Seen, s => s.StartsWith("ExceptionForm|SmartFiles|Für die Datei 'C_STD.xls' ist keine Verarbeitung konfiguriert!"));
				}
				Assert.StartsWith("Exception: 'Für die Datei 'C_STD.xls' ist keine Verarbeitung konfiguriert!'", File.ReadAllText(saved));
				Assert.Contains("Für die Datei 'C_STD.xls' ist keine Verarbeitung konfiguriert!", File.ReadAllText(Path.Combine(InProgram.Folder, "SmartFilesProtokoll.log")));
			}
		}

	}
}
