using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using SmartFilesCommon;
using Xunit;
using File = System.IO.File;

namespace SmartFiles.Tests
{
	public class FormTests
	{
		[Fact]
		public void SettingsFormChangesAndSavesTheSettings() { InProgram.Run(GetType(), nameof(ChangeSettings)); }

		static void ChangeSettings()
		{
			using (Setup setup = new Setup())
			{
				setup.Publish();
				// The step counter goes through these values in order. 0 means press Opacity on
				// the settings form. 2 means the opacity was applied, so press GKZ. 4 means the
				// password form was closed, so check and save.
				int step = 0;
				using (Ui ui = new Ui(form =>
				{
					switch (form.Name)
					{
						case "OpacityForm":
							// A track bar value of 60 becomes the label "Transparenz: 60 %" and
							// the saved opacity 0.6.
							Ui.Find<TrackBar>(form, "trackBarOpacity").Value = 60;
							Ui.Click(form, "buttonApply");
							step = 2;
							return true;
						case "AdminPasswortForm":
							Ui.Find<TextBox>(form, "textBoxPasswort").Text = "geraten";
							Ui.Click(form, "buttonAnmelden");
							Assert.True(Ui.Find<Label>(form, "labelPasswordFalse").Visible);
							form.Close();
							step = 4;
							return true;
						case "SettingsForm":
							if (step == 0 || step == 2)
							{
								Ui.Press(form, step == 0 ? "buttonOpacity" : "buttonGKZ");
								step++;
							}
							if (step != 4)
								return false;
							Assert.Equal("Transparenz: 60 %", Ui.Find<Label>(form, "labelOpacity").Text);
							Assert.Equal("GKZ: 12345", Ui.Find<Label>(form, "labelGKZ").Text);
							Ui.Find<RadioButton>(form, "radioButtonUserAnimation").Checked = true;
							Assert.True(Ui.Find<TextBox>(form, "textBoxUserAnimationPath").Enabled);
							Ui.Find<TextBox>(form, "textBoxUserAnimationPath").Text = "/bilder/fertig.gif";
							Ui.Find<NumericUpDown>(form, "numericUpDownAnimationTime").Value = 1500;
							// The empty middle line gives no key, so exactly two license keys are
							// saved.
							Ui.Find<TextBox>(form, "textBoxLicenseKeys").Text = "erster Schlüssel\r\n\r\nzweiter Schlüssel";
							Ui.Click(form, "buttonSave");
							return true;
					}
					return false;
				}))
				{
					// The settings file is given as input instead of a document, and the settings
					// form opens for it.
					Setup.Main(Path.Combine(setup.Root, "Settings.smart"));
				}

				SmartFilesSettings settings = SmartFilesSettings.LoadFromXML(setup.SettingsFile);
				Assert.Equal(0.6, settings.Opacity, 2);
				Assert.False(settings.ShowDefaultAnimation);
				Assert.True(settings.ShowFinishAnimation);
				Assert.Equal("/bilder/fertig.gif", settings.UserAnimationPath);
				Assert.Equal(1500, settings.UserAnimationTime);
				Assert.Equal(new[] { "erster Schlüssel", "zweiter Schlüssel" }, settings.ListLicenseKeys.Select(k => k.Key).ToArray());
				Assert.Equal(12345, settings.GKZ);
			}
		}

		/// <summary>Two templates: one without licence key, one that needs a key the settings lack.</summary>
		static string TwoTemplates(Setup setup)
		{
			// Only frei.doc is zipped into the local folder. The licensed template requires the
			// key LIZENZ, which the settings do not hold, but it stays visible without the key.
			Directory.CreateDirectory(Path.Combine(setup.Root, "lokal"));
			setup.Zip(Path.Combine(setup.Root, "lokal", "frei.doc"), Path.Combine(setup.Root, "frei.doc"), "frei");
			SmartFilesCommon.File licensed = setup.Template("lizenz.doc", Path.Combine(setup.Root, "lokal"), "*");
			licensed.LicenseKey = "LIZENZ";
			licensed.VisibleWithoutLicenseKey = true;
			licensed.Description = "Mit Lizenz";
			SmartFilesCommon.File free = setup.Template("frei.doc", Path.Combine(setup.Root, "lokal"), "*");
			free.Description = "Ohne Lizenz";
			setup.Document("C_STD.xls", licensed, free).InputFile.Description = "Vorlagen für C_STD";
			setup.Publish();
			return setup.Input("C_STD.xls", "Eingabe");
		}

		[Fact]
		public void SelectFileFormOpensOnlyLicensedTemplatesAndAsksBeforeCancel() { InProgram.Run(GetType(), nameof(SelectTemplate)); }

		static void SelectTemplate()
		{
			using (Setup setup = new Setup())
			{
				string input = TwoTemplates(setup);
				int step = 0, closed = 0;
				string output;
				using (Ui ui = new Ui(form =>
				{
					// The confirm box after Cancel sets step 2 before it is answered No, and that
					// lets the next call on the selection form go on.
					if (Ui.IsMessageBox(form, "Sind Sie sicher, dass sie den Vorgang abbrechen möchten?"))
					{
						step = 2;
						return Ui.Answer(form, DialogResult.No);
					}
					if (form.Name != "SelectFileForm")
						return form.Name == "SplashScreenFinishAnimation";
					ListView list = Ui.Find<ListView>(form, "listViewFiles");
					Label description = Ui.Find<Label>(form, "labelDescription");
					Button open = Ui.Find<Button>(form, "buttonOpen");
					if (step == 0)
					{
						// The unlicensed template is listed first, and the licensed one is grey.
						// Selecting the licensed one shows the key message and disables Open.
						Assert.Equal(new[] { "frei", "lizenz" }, list.Items.Cast<ListViewItem>().Select(i => i.Text).ToArray());
						Assert.Equal(Color.DarkGray, list.Items[1].ForeColor);
						list.Items[1].Selected = true;
						Assert.Equal("Für diese Verarbeitung benötigen sie einen Lizenzschlüssel!", description.Text);
						Assert.False(open.Enabled);
						form.FormClosed += (s, e) => closed++;
						Ui.Press(form, "buttonCancel");
						step = 1;
					}
					if (step != 2)
						return false;
					// No keeps the selection open; it is not closed and shown again
					Assert.Equal(0, closed);
					list.Items[0].Selected = true;
					Assert.Equal("Ohne Lizenz", description.Text);
					Assert.True(open.Enabled);
					Ui.Click(form, "buttonOpen");
					return true;
				}))
				{
					output = Setup.Main(input);
					Assert.Contains(ui.Seen, s => s.StartsWith("|Abbrechen|"));
				}
				// The template was opened from the work folder under the root, which shows where
				// it was unpacked.
				Assert.Contains("Word: Dokument1 aus " + Path.Combine(setup.Root + @"\work", "frei.doc"), output);
			}
		}

		[Fact]
		public void CancelWithYesEndsTheProgramWithoutProcessing()
		{
			// Run without a 'killed' action asserts exit code 0. The body throws if Main returns,
			// so only the program ending its own process with code 0 passes.
			Assert.DoesNotContain("Word:", InProgram.Run(GetType(), nameof(CancelWithYes)));
		}

		static void CancelWithYes()
		{
			using (Setup setup = new Setup())
			{
				string input = TwoTemplates(setup);
				// Any other form (an error box, the finish animation) is left open, so the program cannot end.
				using (Ui ui = new Ui(form =>
				{
					if (Ui.IsMessageBox(form, "Sind Sie sicher, dass sie den Vorgang abbrechen möchten?"))
						return Ui.Answer(form, DialogResult.Yes);
					if (form.Name != "SelectFileForm")
						return false;
					Ui.Press(form, "buttonCancel");
					return true;
				}))
				{
					// Not Setup.Main: what the program prints must reach the parent even when it ends the process.
					Program.Main(new[] { input });
				}
				throw new Exception("Main ist zurückgekehrt, statt das Programm zu beenden.");
			}
		}

		[Fact]
		public void ShowOffersEvenOneTemplateAndSavesTheInputAsCsv() { InProgram.Run(GetType(), nameof(SaveAsCsv)); }

		static void SaveAsCsv()
		{
			using (Setup setup = new Setup())
			{
				string input = TwoTemplates(setup);
				// Removing the licensed template leaves one, and -show must still offer the
				// selection for it.
				setup.Configuration.DocumentInfos[0].Documents.RemoveAt(0);
				setup.Publish();
				string csv = Path.Combine(setup.Root, "gespeichert.csv");
				string output;
				int step = 0, closed = 0;
				using (Ui ui = new Ui(form =>
				{
					if (form.Name == "SelectFileForm")
					{
						if (step == 0)
						{
							Assert.Single(Ui.Find<ListView>(form, "listViewFiles").Items);
							form.FormClosed += (s, e) => closed++;
							Ui.Press(form, "buttonSaveAsCsv");
							step = 1;
						}
						if (step != 2)
							return false;
						// a cancelled save dialog leaves the selection open
						Assert.Equal(0, closed);
						Ui.Press(form, "buttonSaveAsCsv");
						return true;
					}
					// This is the save dialog opened by the first press. Cancelling it sets step
					// 2, which lets the selection form press Save as CSV again.
					if (step == 1 && form.GetType().FullName == "System.Windows.Forms.CommonDialog+DialogForm")
					{
						Button cancel = Ui.All(form).OfType<Button>().First(b => b.Text == "Cancel");
						cancel.Focus();
						cancel.PerformClick();
						step = 2;
						return false;
					}
					// The second save dialog is answered with the path held in csv.
					return step == 2 && Ui.SaveAs(form, csv);
				}))
				{
					output = Setup.Main("-show", input);
				}
				// The CSV holds exactly the input file's text "Eingabe", and no template was
				// processed.
				Assert.Equal("Eingabe", File.ReadAllText(csv));
				Assert.DoesNotContain("Word:", output);
			}
		}
	}
}
