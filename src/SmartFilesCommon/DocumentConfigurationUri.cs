using System;

namespace SmartFilesCommon
{
    /// <summary>
    /// Document Configuration Uri
    /// </summary>
    public class DocumentConfigurationUri
    {
        private string _uri;

        /// <summary>
        /// Initializes a new instance of the DocumentConfigurationUri class.
        /// </summary>
        public DocumentConfigurationUri() { }

        /// <summary>
        /// property
        /// </summary>
        public string Uri
        {
            set { this._uri = value; }
            get { return this._uri; }
        }

    }
}
