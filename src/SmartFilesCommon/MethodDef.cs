using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using Solrivex.Common;

namespace SmartFilesCommon
{
    [Serializable]
    public class MethodDef
    {
        #region fields
        private string _fileToOpen;
        private List<string> _arguments;
        private string _paramSql;
        private string _methodName;
        #endregion

        #region constructors
        /// <summary>
        /// Initializes a new instance of the MethodDef class.
        /// </summary>
        public MethodDef() { }

        /// <summary>
        /// Initializes a new instance of the MethodDef class.
        /// </summary>
        public MethodDef(string methodName, string paramSql)
        {
            this._methodName = methodName;
            this._paramSql = paramSql;
        }
        #endregion

        #region properties
        /// <summary>
        /// property
        /// </summary>
        public string FileToOpen
        {
            set { this._fileToOpen = value; }
            get { return this._fileToOpen; }
        }
        /// <summary>
        /// property
        /// </summary>
        public List<string> Arguments
        {
            set { this._arguments = value; }
            get { return this._arguments; }
        }
        /// <summary>
        /// property
        /// </summary>
        public string ParamSql
        {
            set { this._paramSql = value; }
            get { return this._paramSql; }
        }
        /// <summary>
        /// property
        /// </summary>
        public string MethodName
        {
            set { this._methodName = value; }
            get { return this._methodName; }
        }
        #endregion
    }
}
