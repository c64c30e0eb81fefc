/*
 * Plain settings holder for the root drive, animation options, opacity, the HeadWordDocument and
 * BottomWordDocument strings, a GKZ number and the list of license keys, read and written through
 * XMLSerializer.LoadXML and SaveXML. The constructor sets nothing, so every field keeps its
 * default (null strings and list, zero numbers, false flags) until a setter or LoadFromXML fills
 * it.
 */
using System.Collections.Generic;
using Solrivex.Common;
using Solrivex.IO;
using System.IO;


namespace SmartFilesCommon
{
    /// <summary>
    /// Smart Files Settings
    /// </summary>
    public class SmartFilesSettings
    {
        private string _rootDrive;
        private int _userAnimationTime;
        /// <summary>
        /// The constructor leaves this null, unlike the list in DocumentConfiguration, so callers
        /// must check it before enumerating.
        /// </summary>
        private List<LicenseKey> _listLicenseKeys;
        /// <summary>
        /// This is held as an int, whereas Base.CreateKey and GetFaktor read a GKZ as a string
        /// digit by digit. Converting it with ToString drops any leading zeros, which changes the
        /// digits those methods see.
        /// </summary>
        private int _gkz;
        private string _bottomWordDocument;
        private string _headWordDocument;
        private double _opacity;
        private bool _showDefaultAnimation;
        private string _userAnimationPath;
        private bool _showFinishAnimation;

        /// <summary>
        /// Initializes a new instance of the SmartFilesSettings class.
        /// </summary>
        public SmartFilesSettings() { }

        /// <summary>
        /// property
        /// </summary>
        public string RootDrive
        {
            set { this._rootDrive = value; }
            get { return this._rootDrive; }
        }
        /// <summary>
        /// property
        /// </summary>
        public int UserAnimationTime
        {
            set { this._userAnimationTime = value; }
            get { return this._userAnimationTime; }
        }
        /// <summary>
        /// property
        /// </summary>
        public List<LicenseKey> ListLicenseKeys
        {
            set { this._listLicenseKeys = value; }
            get { return this._listLicenseKeys; }
        }
        /// <summary>
        /// property
        /// </summary>
        public int GKZ
        {
            set { this._gkz = value; }
            get { return this._gkz; }
        }
        /// <summary>
        /// property
        /// </summary>
        public string BottomWordDocument
        {
            set { this._bottomWordDocument = value; }
            get { return this._bottomWordDocument; }
        }
        /// <summary>
        /// property
        /// </summary>
        public string HeadWordDocument
        {
            set { this._headWordDocument = value; }
            get { return this._headWordDocument; }
        }
        /// <summary>
        /// property
        /// </summary>
        public double Opacity
        {
            set { this._opacity = value; }
            get { return this._opacity; }
        }
        /// <summary>
        /// property
        /// </summary>
        public bool ShowDefaultAnimation
        {
            set { this._showDefaultAnimation = value; }
            get { return this._showDefaultAnimation; }
        }
        /// <summary>
        /// property
        /// </summary>
        public string UserAnimationPath
        {
            set { this._userAnimationPath = value; }
            get { return this._userAnimationPath; }
        }
        /// <summary>
        /// property
        /// </summary>
        public bool ShowFinishAnimation
        {
            set { this._showFinishAnimation = value; }
            get { return this._showFinishAnimation; }
        }

        /// <summary>
        /// LoadFromXML
        /// </summary>
        /// <param name="file">file</param>
        /// <returns>SmartFilesSettings</returns>
        public static SmartFilesSettings LoadFromXML(string file)
        {
            // A missing file is reported with its name before the serializer is called.
            if (!System.IO.File.Exists(file))
            {
                string message = string.Format("Die Datei '{0}' konnte nicht gefunden werden!", file);
                throw new SolrivexCommonException(message);
            }

            // Returns null rather than throwing when the file deserializes to a different type.
            return Solrivex.IO.XMLSerializer.LoadXML(file, typeof(SmartFilesSettings)) as SmartFilesSettings;
        }

        /// <summary>
        /// SaveXmlToFile
        /// </summary>
        /// <param name="file">file</param>
        /// <param name="settings">settings</param>
        public static void SaveToXML(string file, SmartFilesSettings settings)
        {
            // Unlike SaveAsXml in the two configuration classes, there is no catch here, so a
            // SolrivexCommonException reaches the caller without the file name added.
            Solrivex.IO.XMLSerializer.SaveXML(file, settings);
        }

    }
}
