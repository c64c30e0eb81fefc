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
				// Only Anderes.xls is configured, so the input C_STD.xls below has no processing
				// and raises the error.
				setup.Document("Anderes.xls", setup.Template("x.doc", "%#CONFIGFOLDER#%/x.zip", "*"));
				setup.Publish();
				string saved = Path.Combine(setup.Root, "fehler.txt");
				// a full log beside the program is started anew, whatever the working folder
				string log = Path.Combine(InProgram.Folder, "SmartFilesProtokoll.log");
				File.WriteAllBytes(log, new byte[4800000]);
				Environment.CurrentDirectory = setup.Root;
				bool details = false, pressed = false;
				// The ExceptionForm goes through three calls. The first opens the details, the
				// second checks the enlarged height and presses Save, and the third clicks OK only
				// once the save dialog has written the file.
				using (Ui ui = new Ui(form =>
				{
					if (form.Name == "ExceptionForm" && !details)
					{
						Ui.Click(form, "buttonDetails");
						// the new height reaches the form once the window system has taken it
						details = true;
					}
					else if (form.Name == "ExceptionForm" && !pressed)
					{
						Assert.Equal(324, form.Height);
						Ui.Press(form, "buttonSave");
						pressed = true;
					}
					else if (form.Name == "ExceptionForm" && File.Exists(saved))
					{
						Ui.Click(form, "buttonOK");
						return true;
					}
					// Any other form, here the save dialog opened by buttonSave, is answered with
					// the path held in saved.
					return Ui.SaveAs(form, saved);
				}))
				{
					Setup.Main(setup.Input("C_STD.xls", "x"));
					Assert.Contains(ui.Seen, s => s.StartsWith("ExceptionForm|SmartFiles|Für die Datei 'C_STD.xls' ist keine Verarbeitung konfiguriert!"));
				}
				Assert.StartsWith("Exception: 'Für die Datei 'C_STD.xls' ist keine Verarbeitung konfiguriert!'", File.ReadAllText(saved));
				Assert.Contains("Für die Datei 'C_STD.xls' ist keine Verarbeitung konfiguriert!", File.ReadAllText(log));
				// The log held 4,800,000 bytes before the run and must hold under 100,000
				// afterwards, so it was not appended to.
				Assert.True(new FileInfo(log).Length < 100000);
			}
		}

	
		[Fact]
		public void FirstRunStartsByItselfThenNoServerAnswers() { InProgram.Run(GetType(), nameof(NoServer)); }

		static void NoServer()
		{
			string root = Path.Combine(InProgram.Folder, "root");
			Directory.CreateDirectory(root);
			SmartFilesConfiguration config = SmartFilesConfiguration.LoadFromXml(Path.Combine(InProgram.Folder, @"lib\SmartFilesConfiguration.xml"));
			List<DocumentConfigurationUri> uris = new List<DocumentConfigurationUri>();
			// Each server is disposed when its using ends, so both configured URLs point at
			// servers that no longer answer.
			for (int i = 0; i < 2; i++)
				using (LocalServer closed = new LocalServer(root))
					uris.Add(new DocumentConfigurationUri { Uri = closed.Url + "SmartFiles/SmartFilesDocumentConfiguration.zip" });
			config.ListDocumentConfigurationUris = uris;
			SmartFilesConfiguration.SaveAsXml(Path.Combine(InProgram.Folder, @"lib\SmartFilesConfiguration.xml"), config);
			string input = Path.Combine(root, "C_STD.xls");
			File.WriteAllText(input, "x");

			using (Ui ui = new Ui(form =>
			{
				// This install form stands for the first run, and entering the GKZ and root drive
				// lets the program go on to the download.
				if (form.Name == "GKZInstallForm")
				{
					Ui.Find<TextBox>(form, "textBoxGKZ").Text = "12345";
					Ui.Find<ComboBox>(form, "comboBoxRootDrive").Text = root;
					Ui.Click(form, "buttonOK");
					return true;
				}
				return form.Name == "ExceptionForm" && Ui.Answer(form, DialogResult.OK);
			}))
			{
				Setup.Main(input);
				Assert.Contains("ExceptionForm|SmartFiles|Die Konfigurationsdatei konnte von keinem der konfigurierten Server heruntergeladen werden!", ui.Seen);
			}
			// The GKZ is saved in the root's settings even though the download then failed.
			Assert.Equal(12345, SmartFilesSettings.LoadFromXML(Path.Combine(root, "SmartFiles", "Settings.smart")).GKZ);
			Assert.Contains("Es ist ein Fehler aufgetreten!", File.ReadAllText(Path.Combine(InProgram.Folder, "SmartFilesProtokoll.log")));
		}

		[Fact]
		public void AMissingLocalDownloadIsReported() { InProgram.Run(GetType(), nameof(MissingFile)); }

		static void MissingFile()
		{
			using (Setup setup = new Setup())
			{
				// The template's location is a folder that is never created, so the download file
				// is missing and Word is never started.
				setup.Document("C_STD.xls", setup.Template("brief.doc", Path.Combine(setup.Root, "fehlt"), "*"));
				setup.Publish();
				using (Ui ui = new Ui(form => form.Name == "ExceptionForm" && Ui.Answer(form, DialogResult.OK)))
				{
					string output = Setup.Main(setup.Input("C_STD.xls", "x"));
					Assert.Contains("ExceptionForm|SmartFiles|Die Datei '" + Path.Combine(setup.Root, "fehlt", "brief.doc") + "' konnte nicht gefunden werden!", ui.Seen);
					Assert.DoesNotContain("Word:", output);
				}
			}
		}

		[Fact]
		public void VersionMessagesAskAndTheForcedOneStopsProcessing() { InProgram.Run(GetType(), nameof(VersionMessages)); }

		static void VersionMessages()
		{
			using (Setup setup = new Setup())
			{
				setup.Document("C_STD.xls", setup.Template("brief.doc", Path.Combine(setup.Root, "fehlt"), "*"));
				setup.Configuration.NewVersionMsg = "Es gibt eine neue Version. Jetzt herunterladen?";
				setup.Configuration.ForceNewVersionMsg = "Diese Version wird nicht mehr unterstützt. Jetzt herunterladen?";
				setup.Configuration.DownloadUrl = setup.Server.Url + "neu";
				setup.Publish();
				// Every message box is answered No. The ExceptionForm for the missing file is not
				// answered, so the run only ends if the forced version message stops processing
				// first.
				using (Ui ui = new Ui(form => form.GetType().Name == "MessageBoxForm" && Ui.Answer(form, DialogResult.No)))
				{
					string output = Setup.Main(setup.Input("C_STD.xls", "x"));
					// Progress screens are filtered out, so exactly these two messages must
					// appear, the optional one before the forced one.
					Assert.Equal(new[] { "|SmartFiles|Es gibt eine neue Version. Jetzt herunterladen?", "|SmartFiles|Diese Version wird nicht mehr unterstützt. Jetzt herunterladen?" },
						ui.Seen.Where(s => !s.StartsWith("ProgressScreen")).ToArray());
					Assert.DoesNotContain("Word:", output);
				}
			}
		}
	}
}
