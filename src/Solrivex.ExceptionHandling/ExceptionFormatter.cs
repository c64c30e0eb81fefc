using System;
using System.Collections.Generic;
using System.Text;


namespace Solrivex.ExceptionHandling
{
    /// <summary>
    /// Formatiert Exceptions als Text
    /// </summary>
	public static class ExceptionFormatter
	{
            /// <summary>
            /// formatiert die Exception samt inneren Exceptions und Stack Trace
            /// </summary>
            /// <param name="exc"><see cref="Exception"/></param>
            /// <returns>string</returns>
		public static string FormatException(Exception exc)
		{
			// A null exception yields an empty string.
			string formattedException = "";
			if (exc != null)
			{
				StringBuilder sb = new StringBuilder();
				// The timestamp is when formatting runs, not when the exception was thrown. It
				// uses the current culture's format.
				sb.AppendFormat("Exception: '{0}' - aufgetreten am {1}\r\nDetails:\r\n", exc.Message != null ? exc.Message : "", DateTime.Now.ToString());
				List<string> listExceptionMessages = GetExceptionMessages(exc);
				// Reversed so the innermost cause comes first and the outer exception last.
				listExceptionMessages.Reverse();
				for (int i = 0; i < listExceptionMessages.Count; i++)
				{
					// Each entry after the first starts on a new line with "- " and i spaces. For
					// example, i=2 gives a newline, a dash and three spaces.
					sb.AppendFormat("{0}{1}{2}", (i > 0 ? "\r\n- " : ""), new string(' ', i), listExceptionMessages[i]);
				}
				// Only the outer exception's stack trace is written; inner traces are not.
				if (exc.StackTrace != null && exc.StackTrace.Length > 0)
				{
					sb.AppendFormat("\r\nStack Trace: {0}", exc.StackTrace);
				}
				formattedException = sb.ToString();
			}
			return formattedException;
		}

            /// <summary>
            /// liefert die Meldungen der Exception und aller inneren Exceptions
            /// </summary>
		private static List<string> GetExceptionMessages(Exception exc)
		{
			List<string> listExceptionMessages = new List<string>();
			listExceptionMessages.Add(GetSingleExceptionMessage(exc));
			while (exc.InnerException != null)
			{
				exc = exc.InnerException;
				listExceptionMessages.Add(GetSingleExceptionMessage(exc));
			}
			return listExceptionMessages;
		}

            /// <summary>
            /// liefert Meldung und Typ einer einzelnen Exception
            /// </summary>
		private static string GetSingleExceptionMessage(Exception exc)
		{
			string message = "";
			// A null message still adds an empty entry, so the chain keeps its length.
			if (exc.Message != null)
			{
				message = String.Format("'{0}' - {1}", exc.Message, exc.GetType().ToString());
			}
			return message;
		}
	}
}
