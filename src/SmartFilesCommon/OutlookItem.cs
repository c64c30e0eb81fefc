namespace SmartFilesCommon
{
    public class OutlookItem
    {

        private string _terminBeschr;

        /// <summary>
        /// Initializes a new instance of the OutlookItem class.
        /// </summary>
        public OutlookItem(string terminBeschr)
        {
            this._terminBeschr = terminBeschr;
        }

        /// <summary>
        /// property
        /// </summary>
        public string TerminBeschr
        {
            set { this._terminBeschr = value; }
            get { return this._terminBeschr; }
        }
    }
}
