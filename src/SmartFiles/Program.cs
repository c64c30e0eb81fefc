/*
 * Runs one SmartFiles pass for the document path given on the command line. Main reads the
 * switches, makes sure a settings file exists and that a GKZ or root drive is stored, and opens
 * the settings form when the document is named Settings.smart. For any other document, a second
 * thread shows the progress dialog while the main thread gets the working document information
 * from FileDownloadManager and passes it to Execute.DoWork. If processing completed, the finish
 * animation follows. The static inputFileName is shared by both threads: choosing Retry in the
 * progress dialog copies that file to the temp folder, starts a new process on the copy and ends
 * this one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.IO;
using System.Drawing;
using System.Threading;
using Solrivex.IO;
using SmartFilesCommon;
using Solrivex.Common;
using SmartFiles.Properties;
using System.Diagnostics;
using Solrivex.ExceptionHandling;
using Solrivex.Security;
using Path = System.IO.Path;
using FileInfo = System.IO.FileInfo;

namespace SmartFiles
{
    /// <summary>
    /// This is the entry point. An instance only carries the progress thread for one run.
    /// </summary>
    internal class Program
    {
        #region Klassenvariablen
        /// <summary>
        /// Built by Main from every non-switch argument, and read again on the progress thread when
        /// Retry is chosen.
        /// </summary>
        private static string inputFileName = "";
        /// <summary>
        /// Set by the -show switch; when set, Main calls RemoveButtonAnhalten on the progress form.
        /// </summary>
        private static bool showDialog = false;

        /// <summary>
        /// Holds the thread that runs showProgressDialog for this run.
        /// </summary>
        private Thread progressThread;
        #endregion

        #region Klassenfunktionen
        /// <summary>
        /// Diese Funktion löst die Verarbeitung aus und ist somit der Start des Programms.
        /// Als Parameter wird der Pfad des zu bearbeitenden Dokuments erwartet.
        /// </summary>
        /// <param name="args">
        /// Array aus argumenten.
        /// Der Pfad des zu verarbeitenden Dokuments muss das letzte Argument sein;
        /// Optional können vor diesem Pfad noch Parameterschlüssel mitgegeben werden:
        /// -show: schaltet den Fortschrittsdialog (sowie einige andere Interaktionen) aktiv;
        /// </param>
        [STAThread]
        public static void Main(string[] args)
        {
            // Any exception that escapes the inner handling, including a failed LoadConfiguration,
            // ends here in an ExceptionForm.
            try
            {
                Application.EnableVisualStyles();
                InformationLogger logger = InformationLogger.Instance();
                // LoadConfiguration throws instead of returning null, so a missing or unreadable
                // configuration file ends Main before any argument is read.
                SmartFilesConfiguration config = LoadConfiguration();
                // With no arguments these defaults stay in use, but inputFileName then stays empty
                // and the run only reaches the missing-document message.
                SmartFilesSettings settings = new SmartFilesSettings();

                bool processed = false;

                bool reportMissingDocument = true;

                if (args.Length >= 1)
                {
                    try
                    {
                        // Failures here are swallowed, so processing goes on without the code
                        // group.
                        CodeGroup.CreateSOLRIVEXCodeGroup();
                    }
                    catch { }

                    #region Parameter-Prüfung
                    foreach (string value in args)
                    {
                        //Show-Parameter wird hier geprüft und gesetzt
                        if (value.StartsWith("-show"))
                        {
                            showDialog = true;
                        }
                        else if (value.Contains("-FIRSTRUN"))
                        {
                            // The returned configuration is discarded here, and the
                            // missing-document message is turned off, so a run whose only argument
                            // is -FIRSTRUN ends quietly after the form.
                            ShowGKZForm(config);
                            reportMissingDocument = false;
                        }
                        else
                        {
                            // Every argument that is not a switch is appended after a space, so a
                            // path split at spaces is joined again; the leading space is trimmed
                            // after the loop. For example, "C:\My" and "Docs\a.docx" become
                            // "C:\My Docs\a.docx".
                            inputFileName += " " + value;
                        }
                    }
                    inputFileName = inputFileName.TrimStart();
                    #endregion

                    CopySettingsIfNecessary(config.SmartFilesSettingsFile);
                    settings = LoadSettings(config.SmartFilesSettingsFile);

                    // The form appears only if both checks fail; a five-digit GKZ alone or a
                    // filled RootDrive alone skips it. The settings are then reloaded from the
                    // returned configuration, whose settings path the form may have moved to the
                    // new root drive.
                    if (!CheckIfGKZisFilled(settings) && !CheckValue.CheckIfValueFilled(settings.RootDrive))
                    {
                        config = ShowGKZForm(config);
                        settings = LoadSettings(config.SmartFilesSettingsFile);
                    }
                }

                if (CheckValue.CheckIfValueFilled(inputFileName))
                {
                    // The comparison ignores case, so "SETTINGS.SMART" also opens the settings
                    // form instead of being processed.
                    if (string.Compare(Path.GetFileName(inputFileName), "Settings.smart", true) != 0)
                    {
                        FileInfo inputFileInfo = new FileInfo(inputFileName);

                        //Fortschrittsdialog vorbereiten
                        ProgressScreen progressForm = new ProgressScreen(20, args, inputFileInfo.Extension, settings.Opacity);

                        //run program
                        Program program = new Program();

                        if (showDialog)
                        {
                            progressForm.RemoveButtonAnhalten();
                        }

                        FileDownloadManager fileDownloadManager = new FileDownloadManager();

                        try
                        {
                            try
                            {
                                // ShowDialog blocks the new thread, so the dialog stays open while
                                // this thread goes on to download and process.
                                program.progressThread = new Thread(new ParameterizedThreadStart(showProgressDialog));
                                program.progressThread.Start(progressForm);

                                // Progress updates are sent from the main thread to the form
                                // running on the progress thread.
                                progressForm.UpdateProgressBar(new UpdateEvent("Konfiguration wird heruntergeladen..."));

                                DocumentInformation workingDocInfos = fileDownloadManager.GetWorkingDocumentInformation(inputFileName, progressForm, showDialog, config, settings);

                                // A null result means no processing is configured for this
                                // document; the progress form is minimized and then used as owner
                                // of the error box.
                                if (workingDocInfos == null)
                                {
                                    progressForm.SetWindowState(FormWindowState.Minimized);
                                    string message = "Verarbeitung kann nicht durchgeführt werden!\nFür diese Dokument ist keine Verarbeitung konfiguriert!";
                                    MessageBox.Show(progressForm, message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    logger.LogException(null, message, new SolrivexCommonException());

                                }
                                else if (workingDocInfos.InputFile.FileName != "%#keineVerarbeitung#%")
                                {
                                    Execute.DoWork(workingDocInfos, progressForm, settings);
                                    // This flag records a completed DoWork call and is the only
                                    // thing that enables the finish animation.
                                    processed = true;
                                }
                                //else waren keine Verarbeitungen für diese Datei konfiguriert
                            }
                            catch (Exception ex)
                            {
                                progressForm.SetVisible(false);
                                // The locked-file case is recognised only by the beginning of the
                                // exception message text.
                                if (ex.Message.StartsWith("Der Prozess kann nicht auf die Datei"))
                                {
                                    MessageBox.Show("Bitte schließen sie alle Dateien, die bearbeitet werden, bevor sie eine neue Verarbeitung mit SmartFiles starten!",
                                        "SmartFiles", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                }
                                else
                                {
                                    ExceptionForm.Show(ex, "SmartFiles");
                                }
                                logger.LogException(null, "Es ist ein Fehler aufgetreten!", ex);
                            }
                        }
                        catch (Exception handlingEx)
                        {
                            ExceptionForm.Show(handlingEx, "SmartFiles");
                        }
                        finally
                        {
                            // Progress is hidden in every case before any finish animation is
                            // shown. The animation is shown once, on this thread, so its fallback
                            // alone saves the settings.
                            progressForm.SetVisible(false);

                            if (processed)
                            {
                                program.ShowFinishAnimation();
                            }
                        }
                    }
                    else
                    {
                        SettingsForm settingsForm = new SettingsForm();
                        settingsForm.ShowDialog();
                    }
                }
                else if (reportMissingDocument)
                {
                    // Reached only when no path argument was collected and -FIRSTRUN was not
                    // given.
                    string message = "Es wurde kein Dokument (Argument) angegeben!";
                    MessageBox.Show(message, "SmartFiles", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    logger.LogException(null, message, null);
                }
                logger.Dispose();
            }
            catch (Exception ex)
            {
                ExceptionForm.Show(ex, "SmartFiles");
            }
        }

        /// <summary>
        /// Prüft, ob in den Einstellungen eine fünfstellige GKZ hinterlegt ist.
        /// </summary>
        private static bool CheckIfGKZisFilled(SmartFilesSettings settings)
        {
            // Accepts only values whose decimal form has five digits, so 12345 passes while 1234
            // fails.
            if (settings.GKZ > 0 && settings.GKZ.ToString().Length == 5)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Legt die Einstellungsdatei aus den Ressourcen an, falls sie noch nicht existiert.
        /// </summary>
        private static void CopySettingsIfNecessary(string settingsFile)
        {
            // The directory is created first so that writing the embedded default settings cannot
            // fail on a missing folder.
            if (!System.IO.File.Exists(settingsFile))
            {
                Solrivex.IO.Directory.CreateDirectoryIfNotExists(Path.GetDirectoryName(settingsFile));
                System.IO.File.WriteAllBytes(settingsFile, Resources.Settings);
            }
        }

        /// <summary>
        /// Fragt GKZ und Stammlaufwerk ab und speichert diese in Konfiguration und Einstellungen.
        /// </summary>
        private static SmartFilesConfiguration ShowGKZForm(SmartFilesConfiguration config)
        {
            // The paths below are rebuilt from the drive the user entered in this modal form.
            GKZInstallForm gkzForm = new GKZInstallForm();
            gkzForm.ShowDialog();

            // With the placeholder present it is replaced by the entered drive. Otherwise the
            // first three characters are taken as the old drive root, so "C:\SmartFiles\x" with
            // RootDrive "H:\" becomes "H:\SmartFiles\x".
            if (config.ApplicationDownloadPath.Contains("%#ROOTDRIVE#%"))
            {
                config.ApplicationDownloadPath = config.ApplicationDownloadPath.Replace("%#ROOTDRIVE#%", gkzForm.RootDrive);
            }
            else
            {
                config.ApplicationDownloadPath = gkzForm.RootDrive + config.ApplicationDownloadPath.Remove(0, 3);
            }

            // Same rule as for the download path; once the configuration is saved without the
            // placeholder, later runs take the three-character branch.
            if (config.SmartFilesSettingsFile.Contains("%#ROOTDRIVE#%"))
            {
                config.SmartFilesSettingsFile = config.SmartFilesSettingsFile.Replace("%#ROOTDRIVE#%", gkzForm.RootDrive);
            }
            else
            {
                config.SmartFilesSettingsFile = gkzForm.RootDrive + config.SmartFilesSettingsFile.Remove(0, 3);
            }

            // The settings file may now sit on a drive where neither the folder nor the file
            // exists yet, so both are created from the embedded default.
            Solrivex.IO.Directory.CreateDirectoryIfNotExists(Path.GetDirectoryName(config.SmartFilesSettingsFile));
            if (!System.IO.File.Exists(config.SmartFilesSettingsFile))
            {
                System.IO.File.WriteAllBytes(config.SmartFilesSettingsFile, Resources.Settings);
            }

            // Loads, updates and saves the file at the new path, so the next LoadSettings in Main
            // sees the entered GKZ and root drive.
            SmartFilesSettings settings = SmartFilesSettings.LoadFromXML(config.SmartFilesSettingsFile);
            settings.GKZ = gkzForm.GKZ;
            settings.RootDrive = gkzForm.RootDrive;
            SmartFilesSettings.SaveToXML(config.SmartFilesSettingsFile, settings);

            // Written to the same lib file that LoadConfiguration reads, so the rewritten paths
            // persist into later runs.
            SmartFilesConfiguration.SaveAsXml(Path.Combine(Application.StartupPath, "lib\\SmartFilesConfiguration.xml"), config);
            return config;
        }

        /// <summary>
        /// Zeigt nach erfolgreicher Verarbeitung die eingestellte Abschluss-Animation.
        /// </summary>
        private void ShowFinishAnimation()
        {
            // Configuration and settings are read from disk again instead of being passed in, so
            // changes saved during this run are seen.
            SmartFilesConfiguration config = LoadConfiguration();
            SmartFilesSettings settings = LoadSettings(config.SmartFilesSettingsFile);

            if (!settings.ShowFinishAnimation)
            {
                return;
            }

            SplashScreenFinishAnimation animation = null;
            if (settings.ShowDefaultAnimation)
            {
                animation = new SplashScreenFinishAnimation();
            }
            else
            {
                try
                {
                    // Any failure in loading the user image or building the animation lands in the
                    // catch below.
                    Image userImage = Image.FromFile(settings.UserAnimationPath);
                    animation = new SplashScreenFinishAnimation(userImage, settings.UserAnimationTime);
                }
                catch
                {
                    //Benutzeranimation nicht ladbar: auf Standardanimation zurücksetzen
                    settings.UserAnimationPath = "";
                    settings.ShowDefaultAnimation = true;
                    SmartFilesSettings.SaveToXML(config.SmartFilesSettingsFile, settings);
                    animation = new SplashScreenFinishAnimation();
                }
            }

            // ShowDialog blocks until the animation closes, and Close then releases the form.
            animation.StartPosition = FormStartPosition.CenterScreen;
            animation.ShowDialog();
            animation.Close();
        }

        /// <summary>
        /// Zeigt den Fortschrittsdialog an. Bei "Wiederholen" wird die Verarbeitung
        /// mit einer temporären Kopie des Dokuments neu gestartet.
        /// </summary>
        private static void showProgressDialog(object o)
        {
            ProgressScreen progressForm = (ProgressScreen)o;
            // Blocks this thread until the dialog closes; Main does not wait for this thread.
            DialogResult result = progressForm.ShowDialog();
            FileInfo inputFileInfo = new FileInfo(inputFileName);

            // For any result other than Retry the thread simply ends.
            if (result != DialogResult.Retry)
            {
                return;
            }

            try
            {
                string tempPath = Path.GetTempPath();
                // The copy keeps the document's file name in the temp folder and overwrites an
                // earlier copy of the same name.
                string tempFile = Path.Combine(tempPath, Path.GetFileName(inputFileInfo.FullName));

                Solrivex.IO.Directory.CreateDirectoryIfNotExists(tempPath);
                System.IO.File.Copy(inputFileName, tempFile, true);
                // The path is not quoted, so a path with spaces arrives as several arguments,
                // which the argument loop in Main joins again.
                Process.Start(Path.Combine(Application.StartupPath, "SmartFiles.exe"), string.Format("{0} {1}", tempFile, "-show"));
                // Killing the current process also ends the main thread, even in the middle of
                // processing.
                Process.GetCurrentProcess().Kill();
            }
            catch (Exception ex)
            {
                ExceptionForm.Show(ex, "SmartFiles");
            }
        }

        /// <summary>
        /// Lädt die Programmkonfiguration aus dem lib-Verzeichnis.
        /// </summary>
        internal static SmartFilesConfiguration LoadConfiguration()
        {
            // This is the same file that ShowGKZForm writes after changing the paths.
            string configFile = Path.Combine(Application.StartupPath, "lib\\SmartFilesConfiguration.xml");
            string errorMessage = string.Format("Fehler beim Laden der Konfigurationsdatei '{0}'!", configFile);

            try
            {
                SmartFilesConfiguration config = SmartFilesConfiguration.LoadFromXml(configFile);
                if (config == null)
                {
                    // The exception thrown for a null result is caught below and wrapped once
                    // more. Any exception other than SolrivexCommonException propagates unchanged.
                    throw new SolrivexCommonException(errorMessage);
                }
                return config;
            }
            catch (SolrivexCommonException ex)
            {
                throw new SolrivexCommonException(errorMessage, ex);
            }
        }

        /// <summary>
        /// Lädt die Benutzereinstellungen aus der angegebenen Datei.
        /// </summary>
        public static SmartFilesSettings LoadSettings(string settingsFile)
        {
            // The file path is part of the message, so a failure names the settings file involved.
            // A null result throws, and that exception, like any SolrivexCommonException raised
            // while loading, is wrapped once more by the catch below.
            string errorMessage = string.Format("Fehler beim Laden der Einstellungsdatei '{0}'!", settingsFile);

            try
            {
                SmartFilesSettings settings = SmartFilesSettings.LoadFromXML(settingsFile);
                if (settings == null)
                {
                    throw new SolrivexCommonException(errorMessage);
                }
                return settings;
            }
            catch (SolrivexCommonException ex)
            {
                throw new SolrivexCommonException(errorMessage, ex);
            }
        }
        #endregion
    }
}
