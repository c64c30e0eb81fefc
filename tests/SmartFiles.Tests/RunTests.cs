/*
 * Runs scenarios through Program.Main and Execute.DoWork: stopping a run from the progress screen,
 * the finish animation with a user image and with a missing one, and the Outlook calendar form.
 * Each fact hands a static scenario to InProgram.Run; the Anhalten fact also passes a callback
 * that gets the program folder and looks in /proc for the restarted process. Ui handlers pick
 * forms by Name, and Setup publishes the settings and configuration before each run.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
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
				// Same name as the input the scenario writes, so each program folder looks only
				// for its own copy.
				string copy = Path.Combine(Path.GetTempPath(), "anhalten-" + Path.GetFileName(folder) + ".xls");
				// Polls at most 100 times, 200 ms apart, so about 20 seconds, and stops at the
				// first match.
				for (int i = 0; i < 100 && restarted == null; i++, Thread.Sleep(200))
				{
					foreach (string process in Directory.GetDirectories("/proc"))
					{
						string commandLine;
						// cmdline separates arguments with NUL; a process that ends between
						// listing and reading is skipped.
						try { commandLine = File.ReadAllText(Path.Combine(process, "cmdline")).Replace('\0', ' '); }
						catch (Exception) { continue; }
						// The restarted run is the program of this folder, given the temp copy and
						// -show. It is killed so that no window is left running.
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
				// The template source is a folder that does not exist.
				setup.Document("C_STD.xls", setup.Template("brief.doc", Path.Combine(setup.Root, "fehlt"), "*"));
				setup.Publish();
				// From here on the server holds every request, the configuration download
				// included, so the progress screen stays up long enough for the click.
				setup.Server.Answer.Reset();
				using (Ui ui = new Ui(form =>
				{
					if (form.Name != "ProgressScreen")
						return false;
					Ui.Click(form, "buttonAnhalten");
					return true;
				}))
				{
					// This name is the one the callback expects to find copied to the temp folder.
					Setup.Main(setup.Input("anhalten-" + Path.GetFileName(InProgram.Folder) + ".xls", "Eingabe"));
				}
			}
		}
	
		[Fact]
		public void FinishAnimationShowsTheUserImageForItsTime() { InProgram.Run(GetType(), nameof(UserAnimation)); }

		[Fact]
		public void MissingUserImageFallsBackToTheDefaultAnimationOnceAndKeepsTheSettings() { InProgram.Run(GetType(), nameof(MissingUserAnimation)); }

		/// <summary>Processes a document with one template; the size of each finish animation shown, and the milliseconds from the first one to the end of Main.</summary>
		static List<Size> ProcessWithAnimation(Setup setup, out long milliseconds)
		{
			// The template comes from a local folder, so the run needs no server answer for it.
			Directory.CreateDirectory(Path.Combine(setup.Root, "lokal"));
			setup.Zip(Path.Combine(setup.Root, "lokal", "brief.doc"), Path.Combine(setup.Root, "brief.doc"), "Brief");
			setup.Document("C_STD.xls", setup.Template("brief.doc", Path.Combine(setup.Root, "lokal"), "*"));
			setup.Publish();
			List<Size> shown = new List<Size>();
			Stopwatch watch = new Stopwatch();
			using (new Ui(form =>
			{
				if (form.Name != "SplashScreenFinishAnimation")
					return false;
				// Start on a running Stopwatch changes nothing, so the time counts from the first
				// animation shown.
				watch.Start();
				shown.Add(Ui.Find<PictureBox>(form, "pictureBoxAnimation").Image.Size);
				return true;
			}))
			{
				Assert.Contains("Word: Dokument1", Setup.Main(setup.Input("C_STD.xls", "Eingabe")));
			}
			milliseconds = watch.ElapsedMilliseconds;
			return shown;
		}

		static void UserAnimation()
		{
			using (Setup setup = new Setup())
			{
				string image = Path.Combine(setup.Root, "fertig.png");
				// 40×30 sets it apart from the 16×16 default animation.
				using (Bitmap bitmap = new Bitmap(40, 30))
					bitmap.Save(image, System.Drawing.Imaging.ImageFormat.Png);
				setup.Settings.ShowDefaultAnimation = false;
				setup.Settings.UserAnimationPath = image;
				setup.Settings.UserAnimationTime = 300;
				long milliseconds;

				Assert.Equal(new[] { new Size(40, 30) }, ProcessWithAnimation(setup, out milliseconds));
				// The default animation stays 3500 ms.
				Assert.InRange(milliseconds, 0, 3000);
			}
		}

		static void MissingUserAnimation()
		{
			using (Setup setup = new Setup())
			{
				setup.Settings.ShowDefaultAnimation = false;
				// No file is ever written at this path.
				setup.Settings.UserAnimationPath = Path.Combine(setup.Root, "geloescht.png");
				setup.Settings.UserAnimationTime = 300;
				long milliseconds;

				// One default-sized animation: the fallback happens once, and the user image is
				// not tried again.
				Assert.Equal(new[] { new Size(16, 16) }, ProcessWithAnimation(setup, out milliseconds));
				// The time shows that the default duration applied, not the 300 ms set for the
				// user image.
				Assert.InRange(milliseconds, 3000, 10000);
				// The settings were saved again with the animation reset; GKZ and RootDrive must
				// stay as published.
				SmartFilesSettings saved = SmartFilesSettings.LoadFromXML(setup.SettingsFile);
				Assert.True(saved.ShowDefaultAnimation);
				Assert.Equal("", saved.UserAnimationPath);
				Assert.Equal(12345, saved.GKZ);
				Assert.Equal(setup.Root, saved.RootDrive);
			}
		}

		[Fact]
		public void ExecuteShowsTheOutlookCalendarFormAndDeletesTheCheckedGroups() { InProgram.Run(GetType(), nameof(OutlookCalendar)); }

		static void Save(string subject, string billing)
		{
			Microsoft.Office.Interop.Outlook.AppointmentItem item = (Microsoft.Office.Interop.Outlook.AppointmentItem)new Microsoft.Office.Interop.Outlook.Application()
				.CreateItem(Microsoft.Office.Interop.Outlook.OlItemType.olAppointmentItem);
			item.Subject = subject;
			item.BillingInformation = billing;
			item.Save();
		}

		static void OutlookCalendar()
		{
			using (Setup setup = new Setup())
			{
				// Two billing groups, one of them with two items, plus an item without billing
				// information.
				Save("Sitzung", "Wahl 2026 Bezirk 1");
				Save("Frist", "Wahl 2026 Bezirk 2");
				Save("Aushang", "Wahl 2026 Bezirk 1");
				Save("Privat", null);
				SmartFilesCommon.File file = new SmartFilesCommon.File("termine.xls", "");
				// The second argument, "Wahl 2026", is the text that the form's add box shows.
				file.Method = new MethodDef("CreateAnAppointment", "qry_termine") { FileToOpen = "SmartFilesOutlook.dll", Arguments = new List<string> { @"%#ROOTDRIVE#%\daten.mdb", "Wahl 2026" } };
				DocumentInformation info = new DocumentInformation(new InputFile("termine.xls", ""), new List<SmartFilesCommon.File> { file });
				ProgressScreen progress = new ProgressScreen(20, new string[0], ".xls", 1);

				using (Ui ui = new Ui(form =>
				{
					if (form.Name != "OutlookCalendarForm")
						return false;
					ListView list = Ui.Find<ListView>(form, "listViewOutlookItems");
					Assert.Equal("Neue Termine (Wahl 2026) einfügen", Ui.Find<CheckBox>(form, "checkBoxHinzufügen").Text);
					// Each billing text is listed once, in the order seen; the item without
					// billing information is not listed.
					Assert.Equal(new[] { "Wahl 2026 Bezirk 1", "Wahl 2026 Bezirk 2" }, list.Items.Cast<ListViewItem>().Select(i => i.Text).ToArray());
					Ui.Find<CheckBox>(form, "checkBoxDelete").Checked = true;
					Assert.True(list.Enabled && list.CheckBoxes);
					// Only the group "Bezirk 1" is checked, so Sitzung and Aushang must be
					// deleted.
					list.Items[0].Checked = true;
					// Adding runs CreateAnAppointment, which reads Access through OleDb: not on Mono.
					Ui.Find<CheckBox>(form, "checkBoxHinzufügen").Checked = false;
					Ui.Click(form, "buttonAusführen");
					return true;
				}))
				{
					Execute.DoWork(info, progress, setup.Settings);
				}

				Assert.Equal(new[] { "Frist", "Privat" }, new Microsoft.Office.Interop.Outlook.Application().Session
					.GetDefaultFolder(Microsoft.Office.Interop.Outlook.OlDefaultFolders.olFolderCalendar).Items
					.Cast<Microsoft.Office.Interop.Outlook.AppointmentItem>().Select(i => i.Subject).ToArray());
				Assert.Equal("Verarbeitung abgeschlossen", Ui.Find<Label>(progress, "labelScreenText").Text);

				// An unknown method name makes DoWork throw, and the message names the method and
				// the argument count.
				file.Method.MethodName = "Gibtsnicht";
				Assert.Contains("Die Methode 'Gibtsnicht' mit 3 Argument(en) gibt es", Assert.Throws<Solrivex.Common.SolrivexCommonException>(() => Execute.DoWork(info, progress, setup.Settings)).Message);
			}
		}
	}
}
