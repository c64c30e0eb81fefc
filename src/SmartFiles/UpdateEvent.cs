using System;

namespace SmartFiles {
    /// <summary>
    /// Update Event of type EventArgs with string property
    /// </summary>
    public class UpdateEvent: EventArgs {
        #region property variables

        /// <summary>
        /// Message of the status.
        /// </summary>
        private string _screenText;

        #endregion property variables

        #region Konstruktor

        public UpdateEvent(){}

        /// <summary>
        /// A null text is allowed. The label then shows empty text.
        /// </summary>
        public UpdateEvent(string screenText)
        {
            _screenText = screenText;
        }

        #endregion Konstruktor

        /// <summary>
        /// Status message copied into the progress label on each update.
        /// </summary>
        public string ScreenText {
            get { return _screenText; }
            set { _screenText = value; }
        }
    }
}
