/*
 * Process-wide configuration object reached through Instance(), carrying the settings file path,
 * the list of document configuration URIs, a download path with a built-in fallback, and a
 * timeout. Saving and loading use the plain SaveXML and LoadXML pair, not the encrypting pair used
 * by DocumentConfiguration. LoadFromXml returns a separate object, because the singleton field is
 * assigned only inside Instance(), so a loaded configuration does not become what Instance()
 * returns.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Solrivex.Common;
using Solrivex.IO;
using System.Xml.Serialization;

namespace SmartFilesCommon
{
    /// <summary>
    /// Singleton class - SmartFilesConfiguration
    /// </summary>
    public class SmartFilesConfiguration : ICloneable
    {
        private static volatile SmartFilesConfiguration singleton; 

        #region fields
        private string _smartFilesSettingsFile;
        private List<DocumentConfigurationUri> _listDocumentConfigurationUris;
        private string _applicationDownloadPath;
        /// <summary>
        /// The default of 300000 holds until TimeOut is set. No range check is applied, so zero or
        /// negative values are stored as given.
        /// </summary>
        int _timeOut = 300000;
        #endregion

        #region constructors
        /// <summary>
        /// Initializes a new instance of the SmartFilesConfiguration class.
        /// </summary>
        private SmartFilesConfiguration()
        {
        }
        #endregion

        #region Instance
        /// <summary>
        /// Instance
        /// </summary>
        /// <returns>SmartFilesConfiguration</returns>
        public static SmartFilesConfiguration Instance()
        {
            // Every call takes the type lock, so two first calls from different threads cannot
            // each create an instance. The field is read after the lock is released, and it is
            // assigned only inside this lock.
            lock (typeof(SmartFilesConfiguration))
            {
                if (singleton == null)
                {
                    singleton = new SmartFilesConfiguration();
                }
            }
            return singleton;
        }
        #endregion

        #region properties
        /// <summary>
        /// property
        /// </summary>
        public string SmartFilesSettingsFile
        {
            set { this._smartFilesSettingsFile = value; }
            get { return this._smartFilesSettingsFile; }
        }
        /// <summary>
        /// property
        /// </summary>
        public List<DocumentConfigurationUri> ListDocumentConfigurationUris
        {
            set { this._listDocumentConfigurationUris = value; }
            get { return this._listDocumentConfigurationUris; }
        }
        /// <summary>
        /// property
        /// </summary>
        public int TimeOut
        {
            set { this._timeOut = value; }
            get { return this._timeOut; }
        }
        /// <summary>
        /// property
        /// </summary>
        public string ApplicationDownloadPath
        {
            set { this._applicationDownloadPath = value; }
            get 
            {
                // When CheckIfValueFilled rejects the stored value, the getter falls back to a
                // fixed path starting with the %#ROOTDRIVE#% token, the same token
                // Base.GetWorkingFile replaces with the root drive; InputFile.DestinationFilePath
                // also falls back to this property.
                if (CheckValue.CheckIfValueFilled(this._applicationDownloadPath))
                {
                    return this._applicationDownloadPath;
                }
                else
                {
                    return @"%#ROOTDRIVE#%\tmp\SmartFiles\download";
                }
            }
        }
        #endregion
        #region Public Methods
        /// <summary>
        /// Clones this instance.
        /// </summary>
        /// <returns></returns>
        public Object Clone()
        {
            // MemberwiseClone is shallow, so the clone shares the same
            // ListDocumentConfigurationUris list object with this instance.
            return this.MemberwiseClone();
        }
        #endregion
        #region Serialization
        /// <summary>
        /// SaveAsXml
        /// </summary>
        /// <param name="file">file</param>
        /// <param name="config">config</param>
        public static void SaveAsXml(string file, SmartFilesConfiguration config)
        {
            try
            {
                // Library errors are rewrapped with the file name, and other exception types
                // propagate as thrown.
                XMLSerializer.SaveXML(file, config);
            }
            catch (SolrivexCommonException ex)
            {
                string message = string.Format("Fehler beim Speichern der Datei '{0}'!", file);
                throw new SolrivexCommonException(message, ex);
            }
        }
        /// <summary>
        /// LoadFromXml
        /// </summary>
        /// <param name="file">The file from which to get the data</param>
        /// <returns>SmartFilesConfiguration</returns>
        public static SmartFilesConfiguration LoadFromXml(string file)
        {
            if (!System.IO.File.Exists(file))
            {
                string message = string.Format("Die Datei '{0}' konnte nicht gefunden werden!", file);
                throw new SolrivexCommonException(message);
            }

            return XMLSerializer.LoadXML(file, typeof(SmartFilesConfiguration)) as SmartFilesConfiguration;
        }
        #endregion
    }
}
