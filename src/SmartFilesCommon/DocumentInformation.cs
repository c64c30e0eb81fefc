using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.IO;
using Solrivex.Common;

namespace SmartFilesCommon
{
    /// <summary>
    /// Document Information (showed in Excel)
    /// </summary>
    [Serializable]
    public class DocumentInformation : ICloneable
    {
        #region fields
        private InputFile _inputFile;
        private List<File> _documents;
        #endregion

        #region constructor
        /// <summary>
        /// Initializes a new instance of the DocumentInformation class.
        /// </summary>
        public DocumentInformation()
        {
            this._documents = new List<File>();
        }

        /// <summary>
        /// Initializes a new instance of the DocumentInformation class.
        /// </summary>
        public DocumentInformation(InputFile inputFile, List<File> documents)
        {
            this._inputFile = inputFile;
            this._documents = documents;
        }
        #endregion

        #region properties
        /// <summary>
        /// property
        /// </summary>
        public InputFile InputFile
        {
            set { this._inputFile = value; }
            get { return this._inputFile; }
        }
        /// <summary>
        /// property
        /// </summary>
        [XmlArrayItem(ElementName = "Document")]
        public List<File> Documents
        {
            set { this._documents = value; }
            get { return this._documents; }
        }
        #endregion
        #region Public Methods
        /// <summary>
        /// Clones this instance.
        /// </summary>
        /// <returns></returns>
        public Object Clone()
        {
            return this.MemberwiseClone();
        }
        #endregion

    }
}
