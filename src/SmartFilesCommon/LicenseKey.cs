namespace SmartFilesCommon
{
    /// <summary>
    /// Beinhaltet zulässige Lizensien
    /// </summary>
    public class LicenseKey
    {
        private string _key;

        /// <summary>
        /// Initializes a new instance of the LicenseKey class.
        /// </summary>
        public LicenseKey() { }

        /// <summary>
        /// property
        /// </summary>
        public string Key
        {
            set { this._key = value; }
            get { return this._key; }
        }


    }
}
