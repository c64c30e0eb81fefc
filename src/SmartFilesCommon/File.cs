/*
 * Describes one downloadable file: its name, source folder, target folder, target name, hash,
 * method, macro, visibility and licensing data, and a list of extra files downloaded with it.
 * Every constructor creates the extra-download list before calling FillFile, because FillFile
 * clears that list and refills it. Two getters derive values instead of returning their field.
 * SourceFileName builds a full source path. DestinationFilePath falls back to the download path in
 * the configuration. Clone gives a shallow copy.
 */
using System;
using System.ComponentModel;
using System.Xml.Serialization;
using System.IO;
using Solrivex.Common;
using Solrivex.IO;
using System.Collections.Generic;
using Path = System.IO.Path;

namespace SmartFilesCommon
{
    /// <summary>
    /// File
    /// </summary>
    [Serializable]
    public class File : ICloneable
    {
        #region fields
        private bool _visibleWithoutLicenseKey;
        private string _licenseKey;
        private List<string> _listVisibleTo;
        private string _fileName;
        private string _description;
        private string _sourceFilePath;
        private string _destinationFilePath;
        private string _destinationFileName;
        private string _fileHash;
        private MethodDef _method;
        [XmlArrayItem(ElementName = "AdditionalDownload")]
        private List<File> _additionalDownloads;
        private string _executeMacro;
        #endregion

        #region constructor
        /// <summary>
        /// Initializes a new instance of the File class.
        /// </summary>
        public File()
        {
            // The list is created here so AdditionalDownloads is never null for a new instance.
            this._additionalDownloads = new List<File>();
        }

        /// <summary>
        /// Initializes a new instance of the File class.
        /// </summary>
        public File(string fileName, string fileSourcePath)
        {
            this._additionalDownloads = new List<File>();
            // The list passed in is the field itself, still empty, so FillFile leaves it empty.
            // The hash is computed only if the file exists.
            this.FillFile(fileName, fileSourcePath, "", new MethodDef(), "", this._additionalDownloads);
        }

        /// <summary>
        /// Initializes a new instance of the File class.
        /// </summary>
        public File(string fileName, string fileSourcePath, string fileDestinationPath)
        {
            this._additionalDownloads = new List<File>();
            this.FillFile(fileName, fileSourcePath, fileDestinationPath, new MethodDef(), "", this._additionalDownloads);
        }

        /// <summary>
        /// Initializes a new instance of the File class.
        /// </summary>
        public File(string fileName, string fileSourcePath, string fileDestinationPath, MethodDef method)
        {
            this._additionalDownloads = new List<File>();
            this.FillFile(fileName, fileSourcePath, fileDestinationPath, method, "", this._additionalDownloads);
        }

        /// <summary>
        /// Initializes a new instance of the File class.
        /// </summary>
        public File(string fileName, string fileSourcePath, string fileDestinationPath, MethodDef method, string executeMacro, List<File> additionalDownloads)
        {
            this._additionalDownloads = new List<File>();
            // The caller's items are copied into a new list, so later changes to the caller's list
            // do not affect this instance. additionalDownloads must not be null, because
            // List.AddRange throws on null.
            this.FillFile(fileName, fileSourcePath, fileDestinationPath, method, executeMacro, additionalDownloads);
        }
        #endregion

        #region properties
        /// <summary>
        /// property
        /// </summary>
        public bool VisibleWithoutLicenseKey
        {
            set { this._visibleWithoutLicenseKey = value; }
            get { return this._visibleWithoutLicenseKey; }
        }
        /// <summary>
        /// property
        /// </summary>
        public string LicenseKey
        {
            set { this._licenseKey = value; }
            get { return this._licenseKey; }
        }
        /// <summary>
        /// property
        /// </summary>
        public List<string> ListVisibleTo
        {
            set { this._listVisibleTo = value; }
            get { return this._listVisibleTo; }
        }
        /// <summary>
        /// property
        /// </summary>
        public string FileName
        {
            set { this._fileName = value; }
            get { return this._fileName; }
        }
        /// <summary>
        /// property
        /// </summary>
        public string Description
        {
            set { this._description = value; }
            get { return this._description; }
        }
        /// <summary>
        /// property
        /// </summary>
        public string SourceFilePath
        {
            set { this._sourceFilePath = value; }
            get { return this._sourceFilePath; }
        }
        /// <summary>
        /// property
        /// </summary>
        [XmlIgnore()]
        public string SourceFileName
        {
            get
            {
                // If either the source folder or the file name is not filled, no path can be built
                // and null is returned.
                if (CheckValue.CheckIfValueFilled(this._sourceFilePath) && CheckValue.CheckIfValueFilled(this._fileName))
                {
                    string tempSourceFilePath = this._sourceFilePath;
                    // A path beginning with ".\" is resolved against Environment.CurrentDirectory
                    // at the moment of reading. For example, ".\data" and "a.txt" with current
                    // directory C:\app give C:\app\data\a.txt.
                    if (this._sourceFilePath.StartsWith(@".\"))
                    {
                        tempSourceFilePath = Path.Combine(Environment.CurrentDirectory, this._sourceFilePath.Substring(2));
                    }


                    return Path.Combine(tempSourceFilePath, this._fileName);
                }
                else
                {
                    return null;
                }
            }
        }
        /// <summary>
        /// property
        /// </summary>
        public string DestinationFilePath
        {
            set { this._destinationFilePath = value; }
            get 
            { 
                // An empty stored value is kept as it is. Only the getter substitutes the
                // configured download path, so setting a value later overrides the fallback.
                if (CheckValue.CheckIfValueFilled(this._destinationFilePath))
                {
                    return this._destinationFilePath; 
                }
                return SmartFilesConfiguration.Instance().ApplicationDownloadPath;
            }
        }
        /// <summary>
        /// property
        /// </summary>
        public string DestinationFileName
        {
            set { this._destinationFileName = value; }
            get { return this._destinationFileName; }
        }
        /// <summary>
        /// property
        /// </summary>
        public string FileHash
        {
            set { this._fileHash = value; }
            get { return this._fileHash; }
        }
        /// <summary>
        /// property
        /// </summary>
        public MethodDef Method
        {
            set { this._method = value; }
            get { return this._method; }
        }
        /// <summary>
        /// property
        /// </summary>
        public string ExecuteMacro
        {
            set { this._executeMacro = value; }
            get { return this._executeMacro; }
        }
        /// <summary>
        /// property
        /// </summary>
        public List<File> AdditionalDownloads
        {
            set { this._additionalDownloads = value; }
            get { return this._additionalDownloads; }
        }
        #endregion

        #region Private Method
        /// <summary>
        /// MethodDef FileMethod
        /// </summary>
        private void FillFile(string fileName, string fileSourcePath, string fileDestinationPath,
            MethodDef method, string executeMacro, List<File> additionalDownloads)
        {
            // The fields are assigned directly, so values such as an empty fileDestinationPath are
            // stored unchanged.
            this._fileName = fileName;
            this._sourceFilePath = fileSourcePath;
            this._destinationFilePath = fileDestinationPath;
            this._method = method;
            this._executeMacro = executeMacro;
            // Path.Combine throws on a null fileSourcePath or fileName, so both are required by
            // every constructor that calls FillFile.
            string sourceFileName = Path.Combine(fileSourcePath, fileName);
            // When the source file is missing at construction time, _fileHash keeps its previous
            // value, which is null for a new instance.
            if (System.IO.File.Exists(sourceFileName))
            {
                this._fileHash = FileHasher.GetMd5FileHash(sourceFileName);
            }
            // Clearing first makes FillFile replace the list contents rather than append to them.
            this._additionalDownloads.Clear();
            this._additionalDownloads.AddRange(additionalDownloads);
            
        }
        #endregion
        #region Public Methods
        /// <summary>
        /// Clones this instance.
        /// </summary>
        /// <returns></returns>
        public Object Clone()
        {
            // MemberwiseClone copies the fields one level deep, so the clone shares the same
            // ListVisibleTo and AdditionalDownloads list objects with the original.
            return this.MemberwiseClone();
        }
        #endregion
    }
}
