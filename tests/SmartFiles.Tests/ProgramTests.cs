/*
 * Drives Program.Main end to end through Setup.Main and the Ui watcher, and checks what the run
 * leaves behind: the log after a missing argument, the configuration and settings from a first
 * run, and the files, console output and server requests of a full document run. Each fact passes
 * the name of a static scenario method to InProgram.Run, and the scenario works under
 * InProgram.Folder. Ui.Dispose rethrows a check that failed inside a handler, so the using block
 * must close before the checks after it mean anything.
 */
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
	public class ProgramTests
	{
		[Fact]
		public void NoDocumentShowsTheErrorAndLogsIt() { InProgram.Run(GetType(), nameof(NoDocument)); }

		static void NoDocument()
		{
			// The handler takes only the message box with this text and sets its result to OK,
			// which closes it; any other form returns false and is handed over again on the next
			// 200 ms pass.
			using (Ui ui = new Ui(form => Ui.IsMessageBox(form, "Es wurde kein Dokument (Argument) angegeben!") && Ui.Answer(form, DialogResult.OK)))
			{
				Setup.Main();
				// Seen gets one entry per form when it is first handed over, so a single entry
				// means the message box was the only window opened.
				Assert.Single(ui.Seen);
			}
			// Read after the Ui is disposed and Main has returned, so the error must have been
			// written to the log as well as shown.
			Assert.Contains("Es wurde kein Dokument (Argument) angegeben!", File.ReadAllText(Path.Combine(InProgram.Folder, "SmartFilesProtokoll.log")));
		}

		[Fact]
		public void FirstRunResolvesThePathsAndMakesTheSettings() { InProgram.Run(GetType(), nameof(FirstRun)); }

		static void FirstRun()
		{
			string root = Path.Combine(InProgram.Folder, "root");
			using (Ui ui = new Ui(form =>
			{
				if (form.Name != "GKZInstallForm")
					return false;
				// A four-digit GKZ comes first: the form must stay open and show labelError, and
				// the same handler call then enters a valid value and the root drive.
				Ui.Find<TextBox>(form, "textBoxGKZ").Text = "1234";
				Ui.Click(form, "buttonOK");
				Assert.True(Ui.Find<Label>(form, "labelError").Visible);
				Ui.Find<TextBox>(form, "textBoxGKZ").Text = "54321";
				Ui.Find<ComboBox>(form, "comboBoxRootDrive").Text = root;
				Ui.Click(form, "buttonOK");
				return true;
			}))
			{
				Setup.Main("-FIRSTRUN");
			}

			SmartFilesConfiguration config = SmartFilesConfiguration.LoadFromXml(Path.Combine(InProgram.Folder, @"lib\SmartFilesConfiguration.xml"));
			// The saved paths are joined to the chosen root with '/', so the comparison uses
			// forward slashes.
			Assert.Equal(root + "/SmartFiles/Settings.smart", config.SmartFilesSettingsFile);
			Assert.Equal(root + "/tmp/SmartFiles/download", config.ApplicationDownloadPath);
			Assert.Equal("http://localhost/SmartFiles/SmartFilesDocumentConfiguration.zip", config.ListDocumentConfigurationUris[0].Uri);
			SmartFilesSettings settings = SmartFilesSettings.LoadFromXML(config.SmartFilesSettingsFile);
			Assert.Equal(54321, settings.GKZ);
			Assert.Equal(root, settings.RootDrive);
			Assert.True(settings.ShowFinishAnimation && settings.ShowDefaultAnimation);
			Assert.Equal(1, settings.Opacity);
		}

		[Fact]
		public void ADocumentIsProcessedFromDownloadToFinishAnimation() { InProgram.Run(GetType(), nameof(ProcessDocument)); }

		static void ProcessDocument()
		{
			using (Setup setup = new Setup())
			{
				Directory.CreateDirectory(Path.Combine(setup.Root, "web", "SmartFiles", "vorlagen"));
				Directory.CreateDirectory(Path.Combine(setup.Root, "lokal"));
				setup.Zip(Path.Combine(setup.Root, "web", "SmartFiles", "vorlagen", "brief.zip"), Path.Combine(setup.Root, "brief.doc"), "Sehr geehrte «Name»");
				setup.Zip(Path.Combine(setup.Root, "web", "kopf.zip"), Path.Combine(setup.Root, "kopf.dot"), "Kopf");
				string mdb = Path.Combine(setup.Root, "daten.mdb");
				Database(mdb,
					"CREATE TABLE personen (Name TEXT)",
					"CREATE TABLE dao_links (Name TEXT, Connect TEXT, SourceTableName TEXT)",
					@"INSERT INTO dao_links VALUES ('eingabe', 'Text;DATABASE=C:\alt', 'eingabe.xls')");
				setup.Zip(Path.Combine(setup.Root, "lokal", "daten.mdb"), mdb);

				// '12*' matches GKZ 12345 by prefix, and the request list at the end shows that
				// %#CONFIGFOLDER#% resolves to the served SmartFiles folder.
				SmartFilesCommon.File template = setup.Template("brief.doc", "%#CONFIGFOLDER#%/vorlagen/brief.zip", "12*");
				SmartFilesCommon.File kopf = new SmartFilesCommon.File("kopf.dot", setup.Server.Url + "kopf.zip", @"%#ROOTDRIVE#%\work") { DestinationFileName = "kopf.dot", ExecuteMacro = "Kopf" };
				// The source is a local folder and not a URL, so daten.mdb is copied and adds no
				// server request.
				SmartFilesCommon.File daten = new SmartFilesCommon.File("daten.mdb", Path.Combine(setup.Root, "lokal"), @"%#ROOTDRIVE#%\work") { DestinationFileName = "daten.mdb" };
				template.AdditionalDownloads.AddRange(new[] { kopf, daten });
				// Anderes.xls does not match the input name, and fremd.doc is only for GKZ 99999,
				// so exactly one template is left and no SelectFileForm may appear.
				setup.Document("Anderes.xls", setup.Template("x.doc", "%#CONFIGFOLDER#%/x.zip", "*"));
				setup.Document("C_STD.xls", template, setup.Template("fremd.doc", "%#CONFIGFOLDER#%/x.zip", "99999"));
				setup.Publish();
				// The '-3' suffix still matches C_STD.xls, as RuleTests shows.
				string input = setup.Input("C_STD-3.xls", "Eingabe");

				string output;
				// Only the finish animation is claimed; Main returns with the Ui still watching,
				// and the Seen checks run before Dispose.
				using (Ui ui = new Ui(form => form.Name == "SplashScreenFinishAnimation"))
				{
					output = Setup.Main(input);
					Assert.Single(ui.Seen, s => s.StartsWith("SplashScreenFinishAnimation|"));
					Assert.DoesNotContain(ui.Seen, s => s.StartsWith("SelectFileForm|"));
				}

				// Setup.Document sends the input to %#ROOTDRIVE#%\input under the name
				// eingabe.xls.
				Assert.Equal("Eingabe", File.ReadAllText(Path.Combine(setup.Root, "input", "eingabe.xls")));
				string work = setup.Root + @"\work";
				Assert.Contains("Word: Dokument1 aus " + Path.Combine(work, "brief.doc"), output);
				Assert.Contains("Word: Datenquelle " + work + @"\daten.mdb (SELECT * FROM personen)", output);
				Assert.Equal("Sehr geehrte «Name»\n", File.ReadAllText(Path.Combine(work, "brief.doc")));
				// The linked table eingabe pointed at C:\alt and must now point at a folder under
				// the root drive.
				Assert.Contains("DAO: Tabelle eingabe neu verknüpft mit Text;DATABASE=" + setup.Root + @"\", output);
				// Exactly three requests, in this order: configuration, template, then the
				// additional download kopf.zip.
				Assert.Equal(new[] { "/SmartFiles/SmartFilesDocumentConfiguration.zip", "/SmartFiles/vorlagen/brief.zip", "/kopf.zip" }, setup.Server.Requests);
			}
		}

		/// <summary>
		/// Runs each statement in order on one SQLite 3 connection to the file.
		/// </summary>
		internal static void Database(string file, params string[] sql)
		{
			using (Mono.Data.Sqlite.SqliteConnection connection = new Mono.Data.Sqlite.SqliteConnection("Data Source=" + file + ";Version=3"))
			{
				connection.Open();
				foreach (string statement in sql)
					using (Mono.Data.Sqlite.SqliteCommand command = new Mono.Data.Sqlite.SqliteCommand(statement, connection))
						command.ExecuteNonQuery();
			}
		}
	}
}
