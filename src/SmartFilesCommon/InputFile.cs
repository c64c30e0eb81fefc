using System;
using System.ComponentModel;
using System.Xml.Serialization;
using Solrivex.Common;

namespace SmartFilesCommon
{
    /// <summary>
    /// InputFile
    /// </summary>
    [Serializable]
    public class InputFile
    {
        #region fields
        private string _fileName;
        private string _description;
        private string _destinationFilePath;
        private string _destinationFileName;
        #endregion

        #region constructor
        /// <summary>
        /// Initializes a new instance of the InputFile class.
        /// </summary>
        public InputFile() { }

        /// <summary>
        /// Initializes a new instance of the InputFile class.
        /// </summary>
        public InputFile(string fileName, string destinationFilePath)
        {
            this._fileName = fileName;
            this._destinationFilePath = destinationFilePath;
        }

        /// <summary>
        /// Initializes a new instance of the InputFile class.
        /// </summary>
        public InputFile(string fileName, string destinationFilePath, string destinationFileName)
        {
            this._fileName = fileName;
            this._destinationFilePath = destinationFilePath;
            this._destinationFileName = destinationFileName;
        }
        #endregion

        #region properties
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
        public string DestinationFilePath
        {
            set { this._destinationFilePath = value; }
            get
            {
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
        #endregion
    }
}
