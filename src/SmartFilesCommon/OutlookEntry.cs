using System.Collections.Generic;

namespace SmartFilesCommon
{
    /// <summary>
    /// Outlook Entry
    /// </summary>
    public class OutlookEntry
    {
        private string _description;
        private List<OutlookItem> _listItems;

        /// <summary>
        /// Initializes a new instance of the OutlookEntry class.
        /// </summary>
        public OutlookEntry()
        {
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
        public List<OutlookItem> ListItems
        {
            set { this._listItems = value; }
            get { return this._listItems; }
        }
    }
}
