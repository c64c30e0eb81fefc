/*
 * Prepares the files for a document the user opened. It downloads and unpacks the document
 * configuration from the first reachable server and handles any update notices. It then finds the
 * configuration entry whose input name matches the file, filters that entry's documents by GKZ and
 * license keys, and lets the user choose when needed. Finally it downloads the chosen document and
 * its additional files. The URI that served the configuration is kept in an instance field,
 * because sources marked %#CONFIGFOLDER#% are resolved against its folder. GetFile therefore needs
 * GetWorkingDocumentInformation, or the property setter, to have run first on the same instance.
 */
using System;
using System.Collections.Generic;
using Solrivex.Net;
using Solrivex.IO;
using Solrivex.Zip;
using Solrivex.Common;
using SmartFilesCommon;
using System.Windows.Forms;
using System.IO;
using System.Diagnostics;
using SmartFilesAccess;
using File = SmartFilesCommon.File;
using Directory = Solrivex.IO.Directory;
using Path = System.IO.Path;
using FileInfo = System.IO.FileInfo;

namespace SmartFiles
{
	public class FileDownloadManager
	{
		#region Fields
		/// <summary>
		/// Holds the configuration URI that succeeded. It stays null until a download succeeds or
		/// the property is set.
		/// </summary>
		private string _succeedConfigDownloadUri;
		#endregion

		#region Constructors
		public FileDownloadManager()
		{
			
		}
        #endregion

        #region Properties

        #region SucceedConfigDownloadUri
        public string SucceedConfigDownloadUri
        {
            get
            {
                return _succeedConfigDownloadUri;
            }
            set
            {
                _succeedConfigDownloadUri = value;
            }
        }
        #endregion
        #endregion

        #region Methods
        #region GetWorkingDocumentInformation
        /// <summary>
        /// On success, returns a DocumentInformation that holds exactly the chosen document. When
        /// an update notice or the save option ends the run, returns a result with input file name
        /// "%#keineVerarbeitung#%" and an empty list. Returns null when no document gets selected.
        /// Throws when no server delivers the configuration or no entry matches the file name.
        /// </summary>
        public DocumentInformation GetWorkingDocumentInformation(string inputFileName, ProgressScreen progressScreen, bool showDialog, SmartFilesConfiguration configuration, SmartFilesSettings settings)
		{
            //Declarations
			string errorMsg = "";
			// For example, "%#ROOTDRIVE#%SmartFiles" with root drive "D:\" gives
			// "D:\SmartFiles\SmartFilesDocumentConfiguration.zip".
			string zipFileName = Path.Combine(configuration.ApplicationDownloadPath.Replace("%#ROOTDRIVE#%", settings.RootDrive), "SmartFilesDocumentConfiguration.zip");
            string documentConfigFileName = Path.Combine(configuration.ApplicationDownloadPath.Replace("%#ROOTDRIVE#%", settings.RootDrive), "SmartFilesDocumentConfiguration.xml");
			SmartFilesCommon.DocumentInformation documentInformation = null;
			SmartFilesCommon.File fileSelection;

			Directory.CreateDirectoryIfNotExists(configuration.ApplicationDownloadPath.Replace("%#ROOTDRIVE#%", settings.RootDrive));

			//Download configuration file
			HttpFileDownloader fileDownloader;
			fileDownloader = new HttpFileDownloader();
			bool anyDownload = false;
			// A plain Exception is the starting value, so the error thrown below carries an inner
			// exception even when the URI list is empty.
			Exception lastException = new Exception();
			foreach (DocumentConfigurationUri configUri in configuration.ListDocumentConfigurationUris)
			{
				try
				{
					// Once one URI has delivered and unpacked the archive, the remaining URIs get
					// no requests. A failed download or unzip moves on to the next URI, and only
					// the last error is kept.
					if (!anyDownload)
					{
						fileDownloader.Download(new System.Uri(configUri.Uri), zipFileName, false);
						ZipProvider.UnzipFile(zipFileName, documentConfigFileName);
						_succeedConfigDownloadUri = configUri.Uri;
					}									
					anyDownload = true;
				}
				catch(Exception ex)
				{
					lastException = ex;
				}						
			}
			if (!anyDownload)
			{
				throw new SolrivexCommonException("Die Konfigurationsdatei konnte von keinem der konfigurierten Server heruntergeladen werden!", lastException);
			}	
			
			//Checking and validating configuration file
			DocumentConfiguration docConfig = null;
			try 
			{
				errorMsg = string.Format("Fehler beim Laden der Datei '{0}'!", documentConfigFileName);
				docConfig = DocumentConfiguration.LoadFromXml(documentConfigFileName);

                if (docConfig == null)
                {
                    throw new SolrivexCommonException(errorMsg);
                }

                // This update notice is optional. Yes opens the download URL and ends the run; No
                // restores the progress window and continues.
                if (docConfig.NewVersionMsg != null && docConfig.NewVersionMsg.Length > 0)
                {
                    progressScreen.SetWindowState(FormWindowState.Minimized);
                    if (MessageBox.Show(progressScreen, docConfig.NewVersionMsg, "SmartFiles",
                        MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                    {
                        Process.Start(docConfig.DownloadUrl);
                        return new DocumentInformation(new InputFile("%#keineVerarbeitung#%", ""), new List<File>());
                    }
                    else
                    {
                        progressScreen.SetWindowState(FormWindowState.Normal);
                    }

                }

                // This update notice is mandatory and ends the run whatever the answer. Yes only
                // opens the download URL first.
                if (docConfig.ForceNewVersionMsg != null && docConfig.ForceNewVersionMsg.Length > 0)
                {
                    progressScreen.SetWindowState(FormWindowState.Minimized);
                    if (MessageBox.Show(progressScreen, docConfig.ForceNewVersionMsg, "SmartFiles",
                        MessageBoxButtons.YesNo, MessageBoxIcon.Hand) == DialogResult.Yes)
                    {
                        Process.Start(docConfig.DownloadUrl);
                    }
                    return new DocumentInformation(new InputFile("%#keineVerarbeitung#%", ""), new List<File>());
                }
			}
			catch (SolrivexCommonException exception)
			{
				//Exception occured
				throw new SolrivexCommonException(errorMsg, exception);
			}

			//Check if form should open
			foreach (DocumentInformation extDocInfo in docConfig.DocumentInfos)
			{
				FileInfo fileInfo = new FileInfo(inputFileName);
				if (fileInfo.IsReadOnly)
				{
					fileInfo.IsReadOnly = false;
				}
                string outputFileName = Path.GetFileName(fileInfo.FullName);

                // The first entry whose configured input name matches (see CheckIfEqual) is taken.
                // When that entry names a destination file, the input file is copied there with
                // overwrite, after the placeholders are replaced.
                if (CheckIfEqual(outputFileName, extDocInfo.InputFile.FileName))
                {
                    if (extDocInfo.InputFile.DestinationFileName != null)
                    {
                        Directory.CreateDirectoryIfNotExists(extDocInfo.InputFile.DestinationFilePath.Replace("%#ROOTDRIVE#%", settings.RootDrive).Replace("%#APPDIR#%", Application.StartupPath));
                        System.IO.File.Copy(inputFileName, Path.Combine(extDocInfo.InputFile.DestinationFilePath.Replace("%#ROOTDRIVE#%", settings.RootDrive).Replace("%#APPDIR#%", Application.StartupPath), extDocInfo.InputFile.DestinationFileName), true);
                    }
                    documentInformation = extDocInfo;
                    break;
                }
			}
			fileSelection = null;
            if (documentInformation != null)
            {
                documentInformation = GetVisibleDocuments(documentInformation, settings.GKZ, settings.ListLicenseKeys);			

                // One visible document is selected automatically. Several force the dialog even
                // when showDialog was false. With none and no dialog, nothing is selected and the
                // method returns null.
                if (documentInformation.Documents.Count == 1)
                {				
                    //If only one file sepecified, open this file
                    fileSelection = documentInformation.Documents[0];
                }
                else if (documentInformation.Documents.Count > 1)
                {
                    showDialog = true;
                }

                if (showDialog)
                {
                    SelectFileForm selectFileForm = new SelectFileForm(documentInformation.Documents, documentInformation.InputFile.FileName, documentInformation.InputFile.Description, settings.Opacity, settings.ListLicenseKeys, settings.GKZ.ToString());

                    progressScreen.SetWindowState(FormWindowState.Minimized);
                    DialogResult dialogResult = DialogResult.None;
                    // The dialog reopens until it returns Ignore or Retry, so closing it any other
                    // way shows it again.
                    while (DialogResult.Ignore != dialogResult && DialogResult.Retry != dialogResult)
                    {
                        dialogResult = selectFileForm.ShowDialog();
                    }

                    fileSelection = selectFileForm.SelectedFile;

                    // Retry saves a copy of the input file under the name chosen in the dialog and
                    // ends the run with the marker result. Ignore continues with the dialog's
                    // selected file, which may be null.
                    if (dialogResult == DialogResult.Retry)
                    {
                        System.IO.File.Copy(inputFileName, selectFileForm.SaveFileName, true);
                        selectFileForm.Dispose();
                        return new DocumentInformation(new InputFile("%#keineVerarbeitung#%", ""), new List<File>());
                    }

                    selectFileForm.Dispose();
                    progressScreen.SetWindowState(FormWindowState.Normal);
                }
            }
            else
            {
                throw new SolrivexCommonException(string.Format("Für die Datei '{0}' ist keine Verarbeitung konfiguriert!", Path.GetFileName(inputFileName)));
            }

			if (fileSelection != null)
			{
				progressScreen.UpdateProgressBar(new UpdateEvent(string.Format("Die Datei '{0}' wird heruntergeladen", fileSelection.FileName)));

				//Download and unzip file
				if (CheckValue.CheckIfValueFilled(fileSelection.SourceFilePath))
				{
					// The main document is fetched only when it names a source path. Its
					// additional downloads are fetched either way.
					DownloadAndUnzipFile(fileSelection, settings);
				}
				
				if (fileSelection.AdditionalDownloads.Count > 1)
				{
					// The progress step is split across the extra files by integer division: 3
					// files give 20 / 3 = 6 per step. It is reset to 20 afterwards.
					progressScreen.SetStepSize(20 / fileSelection.AdditionalDownloads.Count);
				}
                foreach (File file in fileSelection.AdditionalDownloads)
                {
                    progressScreen.UpdateProgressBar(new UpdateEvent(string.Format("Die Datei '{0}' wird heruntergeladen", file.FileName)));
                    DownloadAndUnzipFile(file, settings);

                    //Pfade im Mdb setzen
                    if (string.Compare("C:\\", settings.RootDrive, true) != 0 && string.Compare(Path.GetExtension(file.FileName), ".mdb", true) == 0)
                    {
                        // This runs only for .mdb files on a root drive other than "C:\", compared
                        // without regard to case. SetzePfade gets the input's destination file
                        // name and the full path of the downloaded database.
                        Methods m = new Methods();
                        m.SetzePfade(documentInformation.InputFile.DestinationFileName,
                           Path.Combine(file.DestinationFilePath.Replace("%#ROOTDRIVE#%", settings.RootDrive).Replace("%#APPDIR#%", Application.StartupPath), file.DestinationFileName));
                    }
                }

                progressScreen.SetStepSize(20);

				List<File> listFile = new List<File>();
				listFile.Add(fileSelection);
				
				// The result keeps the matched input file but lists only the selected document,
				// which Execute.DoWork reads as its first entry.
				return new DocumentInformation(documentInformation.InputFile, listFile);
			}

			return null;
		}
		#endregion
		#region DownloadAndUnzipFile
		/// <summary>
		/// Expects GetFile to leave a zip archive under the destination name. It copies that file
		/// to the same name with a ".zip" extension and deletes the original. It then unpacks the
		/// archive back to the destination name and deletes the archive. For example, "Daten.mdb"
		/// becomes "Daten.zip", then "Daten.mdb" again.
		/// </summary>
		public void DownloadAndUnzipFile(File file, SmartFilesSettings settings)
		{
			GetFile(file, settings);

            System.IO.File.Copy(Path.Combine(file.DestinationFilePath.Replace("%#ROOTDRIVE#%", settings.RootDrive).Replace("%#APPDIR#%", Application.StartupPath), file.DestinationFileName),
				Path.Combine(file.DestinationFilePath.Replace("%#ROOTDRIVE#%", settings.RootDrive).Replace("%#APPDIR#%", Application.StartupPath), Path.ChangeExtension(file.DestinationFileName, ".zip")), true);
            System.IO.File.Delete(Path.Combine(file.DestinationFilePath.Replace("%#ROOTDRIVE#%", settings.RootDrive).Replace("%#APPDIR#%", Application.StartupPath), file.DestinationFileName));
			ZipProvider.UnzipFile(Path.Combine(file.DestinationFilePath.Replace("%#ROOTDRIVE#%", settings.RootDrive).Replace("%#APPDIR#%", Application.StartupPath), Path.ChangeExtension(file.DestinationFileName, ".zip")), 
                Path.Combine(file.DestinationFilePath.Replace("%#ROOTDRIVE#%", settings.RootDrive).Replace("%#APPDIR#%", Application.StartupPath), file.DestinationFileName));
            System.IO.File.Delete(Path.Combine(file.DestinationFilePath.Replace("%#ROOTDRIVE#%", settings.RootDrive).Replace("%#APPDIR#%", Application.StartupPath), Path.ChangeExtension(file.DestinationFileName, ".zip")));
		}
		#endregion
		#region GetFile
		private void GetFile(File file, SmartFilesSettings settings)
		{
			string errMessage = "";
            string destinationPath = file.DestinationFilePath.Replace("%#APPDIR#%", Application.StartupPath);
			string destinationFile = Path.Combine(destinationPath.Replace("%#ROOTDRIVE#%", settings.RootDrive), file.DestinationFileName);

			if (CheckValue.CheckIfValueFilled(destinationFile))
			{
                Directory.CreateDirectoryIfNotExists(Path.GetDirectoryName(destinationFile));
                if (file.SourceFilePath.StartsWith("%#CONFIGFOLDER#%"))
				{
					//File from configfile directory  
                    try
                    {
                        // The resolved URL is written back into the File, so later calls for the
                        // same File no longer see the %#CONFIGFOLDER#% marker.
                        file.SourceFilePath = this.GetSourceFilePath(file.SourceFilePath);
                        HttpFileDownloader fileDownloader;
                        fileDownloader = new HttpFileDownloader();
                        fileDownloader.Download(new System.Uri(file.SourceFilePath), destinationFile, false);
                    }
                    catch (SolrivexCommonException exception)
                    {
                        errMessage = string.Format("Fehler beim Herunterladen der Datei '{0}'!", file.SourceFilePath);
                        throw new SolrivexCommonException(errMessage, exception);
                    }
				}
				else if (file.SourceFilePath.StartsWith("http://"))
				{
					//File from server
					try
					{
						HttpFileDownloader fileDownloader;
						fileDownloader = new HttpFileDownloader();
						fileDownloader.Download(new System.Uri(file.SourceFilePath), destinationFile, false);
					}
					catch (SolrivexCommonException exception)
					{
						errMessage = string.Format("Fehler beim Herunterladen der Datei '{0}'!", file.SourceFilePath);
						throw new SolrivexCommonException(errMessage, exception);
					}
				}
				else
				{	//File from local directory
					// Local files are read from SourceFileName, not SourceFilePath, and copied
					// with overwrite. A missing source raises an error that names it.
					if (!System.IO.File.Exists(file.SourceFileName))
					{
                        errMessage = string.Format("Die Datei '{0}' konnte nicht gefunden werden!", file.SourceFileName);
						throw new SolrivexCommonException(errMessage);
					}
                    System.IO.File.Copy(file.SourceFileName, destinationFile, true);
				}
			}
		}
		#endregion
		#region GetSourceFilePath
		private string GetSourceFilePath(string xmlSourcePath)
        {
            System.Uri configUri = new System.Uri(_succeedConfigDownloadUri);
            string path = configUri.Scheme + "://" + configUri.Authority;
            int seg;
            for (seg = 0; seg < configUri.Segments.Length - 1; seg++)
            {
                path += configUri.Segments[seg].ToString();
            }
            return xmlSourcePath.Replace("%#CONFIGFOLDER#%/", path);
        }
        #endregion

        #region CheckIfEqual
        private static bool CheckIfEqual(string value2Check, string validValues)
        {
            //Value is valid, if it is equal the valid value
            //Rexexp: C_STD-3.xls and C_STD[2].xls equal C_STD.xls
            System.Text.RegularExpressions.Regex r1 = 
                new System.Text.RegularExpressions.Regex(@"(.[^-\[]*)(-\d+){0,1}(\[\d+\]){0,1}\.(.*)");
            // The first check removes a "-number" or "[number]" suffix before the last extension
            // and compares the result without regard to case. For example, "C_STD-3.xls" gives the
            // groups "C_STD", "-3" and "xls", rebuilt as "C_STD.xls".
            System.Text.RegularExpressions.Match m1 = r1.Match(value2Check);
            string value2Check2 = string.Format("{0}.{1}", m1.Groups[1].Value, m1.Groups[4].Value); 
            if (string.Compare(value2Check2, validValues, true) == 0)
            {
                return true;
            }

            //Value is also valid, if it is equal, due to a valid value that has
            //an asterisk (Zahnarzt*.xls equal Zahnarzt_Praxis.xls)
            System.Text.RegularExpressions.Regex r = 
                new System.Text.RegularExpressions.Regex(string.Format(@"(.[^*]*)\*(.)*\.{0}", m1.Groups[4].Value), 
                System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            // The second check applies when the configured name has an asterisk before the same
            // extension. "Zahnarzt*.xls" yields the prefix "Zahnarzt", and the built pattern
            // "Zahnarzt(.*).xls" matches "Zahnarzt_Praxis.xls". This pattern is case-sensitive and
            // need not span the whole name.
            System.Text.RegularExpressions.Match m = r.Match(validValues);
            if (m.Success)
            {
                System.Text.RegularExpressions.Regex r2 = 
                    new System.Text.RegularExpressions.Regex(string.Format(@"{0}(.*){1}.{2}",m.Groups[1].Value, m.Groups[2].Value, m1.Groups[4].Value));
                System.Text.RegularExpressions.Match m2 = r2.Match(value2Check);
                if (m2.Success)
                {
                    return true;
                }
            }
            return false;
        }
        #endregion

        #region GetVisibleDocuments
        /// <summary>
        /// Keeps documents whose visibility list admits the GKZ. Those without a license key are
        /// shown. Keyed ones are shown when a stored key equals the document's key, ignoring case,
        /// or equals Base.CreateKey of the GKZ and that key. Keyed documents marked visible without
        /// a key but lacking a match are placed after the licensed ones. The entry's own list is
        /// rewritten, and the same object is returned.
        /// </summary>
        private DocumentInformation GetVisibleDocuments(DocumentInformation documentInformation, int gkz, List<LicenseKey> listKeys)
		{
            List<File> listLicenseFiles = new List<File>();
            List<File> listFiles = new List<File>();

			foreach (File fileInfo in documentInformation.Documents)
			{
				if (this.IsVisibleForGKZ(gkz.ToString(), fileInfo.ListVisibleTo))
				{
                    if (!CheckValue.CheckIfValueFilled(fileInfo.LicenseKey))
					{
                        listFiles.Add(fileInfo);
					}
                    else if (CheckValue.CheckIfValueFilled(fileInfo.LicenseKey) && fileInfo.VisibleWithoutLicenseKey)
					{
                        bool documentIsntInForm = false;

                        foreach (LicenseKey key in listKeys)
							{		
                                string nextKey = Base.CreateKey(gkz.ToString(), fileInfo.LicenseKey);
								if (string.Compare(key.Key, fileInfo.LicenseKey, true) == 0 || key.Key == nextKey)
								{
                                    listFiles.Add(fileInfo);
                                    documentIsntInForm = true;
								}

							}
                            if (!documentIsntInForm)
                            {
                                listLicenseFiles.Add(fileInfo);
                            }
					}
                    else if (CheckValue.CheckIfValueFilled(fileInfo.LicenseKey) && !fileInfo.VisibleWithoutLicenseKey)
					{
						foreach (LicenseKey key in listKeys)
						{
                            string nextKey = Base.CreateKey(gkz.ToString(), fileInfo.LicenseKey);
                            if (string.Compare(key.Key, fileInfo.LicenseKey, true) == 0 || key.Key == nextKey)
							{
                                listFiles.Add(fileInfo);
                                break;
							}
						}
					}
				}
			}

            documentInformation.Documents.Clear();
            // The list stays empty unless there is at least one shown document or more than one
            // unlicensed one. A single unlicensed document on its own leaves the list empty.
            if (listLicenseFiles.Count > 1 || listFiles.Count > 0)
            {
                documentInformation.Documents.AddRange(listFiles);
                documentInformation.Documents.AddRange(listLicenseFiles);
            }

            return documentInformation;
		}
		#endregion
		#region IsVisibleForGKZ
		/// <summary>
		/// Each run of digits and asterisks becomes a prefix pattern: "123*" or "123" gives
		/// "(123[0-9]*)*". GKZ "12345" then matches in full and is visible. For "45123", the first
		/// match is an empty one at position 0, so it is not visible. A lone "*" token admits every
		/// GKZ, while an empty list admits none.
		/// </summary>
		private bool IsVisibleForGKZ(string gkz, List<string> listVisibleTo)
		{
			foreach (string visibleTo in listVisibleTo)
			{
				System.Text.RegularExpressions.Regex regxp = new System.Text.RegularExpressions.Regex(@"[0-9*]+");
				System.Text.RegularExpressions.MatchCollection matching = regxp.Matches(visibleTo);
				string regExp = "";

				foreach (System.Text.RegularExpressions.Match m in matching)
				{
					if (m.Value == "*")
					{
						regExp = ".*";
						break;
					}
					else if (m.Value != "")
					{
						regExp = string.Format("{0}({1}[0-9]*)*", regExp, m.Value.Replace("*", ""));
					}
				}

				System.Text.RegularExpressions.Regex r = new System.Text.RegularExpressions.Regex(regExp);
				System.Text.RegularExpressions.Match m2 = r.Match(gkz);

				if (string.Compare(m2.Value, gkz, true) == 0)
				{
					return true;
				}
			}
			return false;
		}
		#endregion
		#endregion
	}
}
