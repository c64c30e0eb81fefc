/*
 * Bundles a download URL, two version messages and the list of DocumentInformation entries, and
 * moves the whole graph to and from a file through the XMLSerializer methods SaveAndEncryptXML and
 * LoadAndDecryptXML. Both static methods take the file path. Saving wraps library errors with the
 * file name, and loading checks that the file exists first.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Solrivex.Common;
using Solrivex.IO;

namespace SmartFilesCommon
{
    /// <summary>
    /// Document Configuration Class (Contains "DOWNLOAD_URL" and DocumentInformations)
    /// </summary>
    [Serializable]
    public class DocumentConfiguration
    {
        #region fields
        private string _downloadUrl;
        private string _forceNewVersionMsg;
        private string _newVersionMsg;
        private List<DocumentInformation> _documentInfos;
        #endregion

        #region constructors
        /// <summary>
        /// Initializes a new instance of the DocumentConfiguration class.
        /// </summary>
        public DocumentConfiguration()
        {
            // The list starts empty so that a new instance can be filled with Add without a null
            // check; the setter can still replace it with null.
            this._documentInfos = new List<DocumentInformation>();
        }
        #endregion

        #region properties
        /// <summary>
        /// property
        /// </summary>
        public string DownloadUrl
        {
            set { this._downloadUrl = value; }
            get { return this._downloadUrl; }
        }
        
        /// <summary>
        /// property
        /// </summary>
        public string ForceNewVersionMsg
        {
            set { this._forceNewVersionMsg = value; }
            get { return this._forceNewVersionMsg; }
        }

        /// <summary>
        /// property
        /// </summary>
        public string NewVersionMsg
        {
            set { this._newVersionMsg = value; }
            get { return this._newVersionMsg; }
        }
        /// <summary>
        /// property
        /// </summary>
        public List<DocumentInformation> DocumentInfos
        {
            set { this._documentInfos = value; }
            get { return this._documentInfos; }
        }
        #endregion

        #region Serialization
        /// <summary>
        /// SaveAsXml
        /// </summary>
        /// <param name="file">file</param>
        /// <param name="config">config</param>
        public static void SaveAsXml(string file, DocumentConfiguration config)
        {
            try
            {
                // Only SolrivexCommonException is wrapped with the file name; other exception
                // types pass through unchanged.
                XMLSerializer.SaveAndEncryptXML(file, config);
            }
            catch (SolrivexCommonException ex)
            {
                string message = String.Format("Fehler beim Speichern der Datei '{0}'!", file);
                throw new SolrivexCommonException(message, ex);
            }
        }
        /// <summary>
        /// LoadFromXml
        /// </summary>
        /// <param name="file">file</param>
        /// <returns>DocumentConfiguration</returns>
        public static DocumentConfiguration LoadFromXml(string file)
        {
            // A missing file is reported with its name here, before the serializer is called.
            if (!System.IO.File.Exists(file))
            {
                string message = String.Format("Die Datei '{0}' konnte nicht gefunden werden!", file);
                throw new SolrivexCommonException(message);
            }

            // The as cast returns null instead of throwing when the deserialized object is not a
            // DocumentConfiguration.
            return XMLSerializer.LoadAndDecryptXML(file, typeof(DocumentConfiguration)) as DocumentConfiguration;
        }
        #endregion
    }
}
