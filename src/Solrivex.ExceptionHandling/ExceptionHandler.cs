using System;
using System.Windows.Forms;

namespace Solrivex.ExceptionHandling
{
        /// <summary>
        /// Verschiedene Optionen die dem Benutzer zur Verfügung gestellt werden können nachdem eine Exception geworfen wurde
        /// </summary>
        public enum ExceptionHandlerOptions
        {
            /// <summary>
            /// Abbrechen oder wiederholen
            /// </summary>            
            AbortRetry = 1,
            /// <summary>
            /// Abbrechen, wiederholen oder ignorieren
            /// </summary>
            AbortRetryIgnore = 2,
            /// <summary>
            /// Abbrechen oder ignorieren
            /// </summary>
            AbortIgnore = 3,
            /// <summary>
            /// Wiederholen oder ignorieren
            /// </summary>
            RetryIgnore = 4
        }
        
        /// <summary>
        /// Ergebnis der Exception-Behandlung bzw. Entscheidung des Benutzers
        /// </summary>
        public enum ExceptionHandlerResult
        {
            /// <summary>
            /// Exception nicht bearbeitet
            /// </summary>
            Unhandled = 1,
            /// <summary>
            /// Exception verarbeitet
            /// </summary>
            Handled = 2,
            /// <summary>
            /// Abbruch
            /// </summary>
            Abort = 3,
            /// <summary>
            /// Aktion noch Mal versuchen
            /// </summary>
            Retry = 4,
            /// <summary>
            /// Ignorieren und fortfahren
            /// </summary>
            Ignore = 5
        }

        /// <summary>
        /// Zeigt dem Benutzer Meldung an und gibt Möglichkeit zu entscheiden ob die Anwendung abgebrochen werden soll...
        /// </summary>
        /// <param name="caption">Formularname</param>
        /// <param name="htmlText">in HTML formatierte Fehler Meldung</param>
        /// <param name="htmlDetail">Tipps auf HTML formatiert</param>
        /// <param name="options"> Art der Exception-Behandlungen; siehe <see cref="ExceptionHandlerOptions"/></param>
        /// <returns><see cref="ExceptionHandlerResult"/></returns>
        public delegate ExceptionHandlerResult UserResponseDelegate(string caption, string htmlText, string htmlDetail, ExceptionHandlerOptions options);
        
        /// <summary>
        /// stellt vordeklarierte Methoden bereit, die einen Exception-Handler-Event benötigen
        /// </summary>
		public static class ExceptionHandler
		{
            /// <summary>
            /// Stays null until the first read of UserResponseProvider. After that read it holds
            /// the default handler, unless the host has assigned its own.
            /// </summary>
            private static UserResponseDelegate _userResponseDelegate;
            
            /// <summary>
            /// gibt den DefaultExceptionHandler zurück oder einen individuellen, 
            /// wenn dieser gesetzt ist
            /// </summary>
			public static UserResponseDelegate UserResponseProvider
			{
				get
				{
					// Lazy fallback: assigning null through the setter makes the next read return
					// DefaultExceptionHandler again, so the getter never returns null.
					if (_userResponseDelegate == null)
					{
						_userResponseDelegate = new UserResponseDelegate(DefaultExceptionHandler);
					}
					return _userResponseDelegate;
				}
				set
				{
					_userResponseDelegate = value;
				}
			}
		
            /// <summary>
            /// übergibt Exception und Handlingselemente
            /// </summary>
            /// <param name="e">Exception</param>
            /// <param name="options">Handlerelement; siehe <see cref="ExceptionHandlerOptions"/></param>
            /// <returns><see cref="ExceptionHandlerResult"/></returns>
		public static ExceptionHandlerResult HandleException(Exception e, ExceptionHandlerOptions options)
		{
			// An empty message makes the prompt show the exception's own message.
			return HandleException(e, "", options);
		}

            /// <summary>
            /// Übergibt Exception-Argumente und wendet Aktion an
            /// </summary>
            /// <param name="e">Exception</param>
            /// <param name="message">Fehler-Meldung</param>
            /// <param name="options">Handlerelement; siehe <see cref="ExceptionHandlerOptions"/></param>
            /// <returns><see cref="ExceptionHandlerResult"/></returns>
		public static ExceptionHandlerResult HandleException(Exception e, string message, ExceptionHandlerOptions options)
		{
			string errorMessage = message;
			// A null or empty message falls back to e.Message, so e must not be null. In that case
			// the prompt text and the detail text are the same string.
			if (errorMessage == null || errorMessage.Length == 0)
			{
				errorMessage = e.Message;
			}

			if (UserResponseProvider.Target != null && UserResponseProvider.Target is Form)
			{
				// The caption is always "Allgemeiner Fehler". The detail argument is always
				// e.Message, whatever message was passed in.
				return UserResponseProvider("Allgemeiner Fehler", errorMessage, e.Message, options);
			}
			else
			{
				return UserResponseProvider("Allgemeiner Fehler", errorMessage, e.Message, options);
			}
		}
		
            /// <summary>
            /// Zeigt die Meldung in einer MessageBox an und wertet die Antwort des Benutzers aus
            /// </summary>
            /// <param name="caption">Fenstertitel</param>
            /// <param name="message">detaillierte Fehler-Ansage</param>
            /// <param name="detailedMessage">nähere Info um das aktuelle Ereignis</param>
            /// <param name="options">Handlerelement; siehe <see cref="ExceptionHandlerOptions"/></param>
            /// <returns><see cref="ExceptionHandlerResult"/></returns>
		private static ExceptionHandlerResult DefaultExceptionHandler(string caption, string message, string detailedMessage, ExceptionHandlerOptions options)
		{
			MessageBoxButtons messageBoxOption;
			DialogResult dialogResult;
			// The message box has no set of buttons that matches every option, so each option
			// borrows one. AbortRetry uses Retry/Cancel and AbortIgnore uses OK/Cancel.
			// RetryIgnore uses Yes/No and adds a hint, because those labels do not say retry or
			// ignore.
			switch (options)
			{
				case ExceptionHandlerOptions.AbortRetry:
					messageBoxOption = MessageBoxButtons.RetryCancel;
					break;
				case ExceptionHandlerOptions.AbortRetryIgnore:
					messageBoxOption = MessageBoxButtons.AbortRetryIgnore;
					break;
				case ExceptionHandlerOptions.AbortIgnore:
					messageBoxOption = MessageBoxButtons.OKCancel;
					break;
				case ExceptionHandlerOptions.RetryIgnore:
					messageBoxOption = MessageBoxButtons.YesNo;
					message += "\n\nKlicken Sie Ja um den Vorgang zu wiederholen und auf Nein um den Fehler zu ignorieren(nicht empfohlen)!";
					break;
				// Values outside the four defined options, such as a cast 0, return Unhandled
				// without showing anything.
				default:
					return ExceptionHandlerResult.Unhandled;
			}
		
			// Blocks until the user clicks a button.
			dialogResult = MessageBox.Show(message, caption, messageBoxOption, MessageBoxIcon.Question);
			// Several buttons map to one result. Abort and Cancel mean Abort, Ignore, No and OK
			// mean Ignore, and Retry and Yes mean Retry. This matches the button mapping above.
			switch (dialogResult)
			{
				case DialogResult.Abort:
					return ExceptionHandlerResult.Abort;
				case DialogResult.Cancel:
					return ExceptionHandlerResult.Abort;
				case DialogResult.Ignore:
					return ExceptionHandlerResult.Ignore;
				case DialogResult.No:
					return ExceptionHandlerResult.Ignore;
				case DialogResult.OK:
					return ExceptionHandlerResult.Ignore;
				case DialogResult.Retry:
					return ExceptionHandlerResult.Retry;
				case DialogResult.Yes:
					return ExceptionHandlerResult.Retry;
				// Any other result, such as None, is reported as Unhandled.
				default:
					return ExceptionHandlerResult.Unhandled;
			}
		}
	}
}
