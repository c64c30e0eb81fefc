using System;
using System.Text;
using System.IO;
using Solrivex.Common;
using Solrivex.IO;
using Microsoft.VisualBasic.Logging;
using Solrivex.ExceptionHandling;
using Path = System.IO.Path;

namespace SmartFilesCommon
{
    /// <summary>
    /// InformationLogger
    /// </summary>
    public class InformationLogger : IDisposable
    {
        private static volatile InformationLogger singleton;

        #region fields
        private FileLogTraceListener _logTrace = new FileLogTraceListener();
        #endregion

        /// <summary>
        /// Initializes a new instance of the InformationLogger class.
        /// </summary>
        private InformationLogger()
        {
            // Info Log
            this._logTrace.Location = LogFileLocation.ExecutableDirectory;
            this._logTrace.BaseFileName = "SmartFilesProtokoll";
            this._logTrace.Encoding = Encoding.Unicode;

        }

        /// <summary>
        /// Returns the single instance of this class.
        /// </summary>
        /// <returns>InformationLogger</returns>
        public static InformationLogger Instance()
        {
            lock (typeof(InformationLogger))
            {
                if (singleton == null)
                {
                    singleton = new InformationLogger();
                }
                return singleton;
            }
        }

        #region LogException
        /// <summary>
        /// Log the given message and exception to the file SmartFilesProtokoll.log in the exe directory
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="message">The message to log</param>
        /// <param name="exc">The exception to log</param>
        public void LogException(object sender, string message, Exception exc)
        {
            const long LogFileSize = 4800000;
            // The folder that LogFileLocation.ExecutableDirectory writes to
            string logPath = Path.Combine(Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath), "SmartFilesProtokoll.log");

            // Check if the size of logfile is greater than constant
            // than delete the file
            if (System.IO.File.Exists(logPath))
            {
                try
                {
                    System.IO.FileInfo fileInformation = Solrivex.IO.FileInfo.Info(logPath);

                    if (fileInformation.Length >= LogFileSize)
                    {
                        try
                        {
                            Solrivex.IO.File.Delete(logPath);
                        }
                        catch (SolrivexCommonException ex)
                        {
                            throw new Exception(string.Format("File '{0}' kann nicht gelöscht werden!", logPath), ex.InnerException);
                        }
                    }
                }
                catch (SolrivexCommonException ex)
                {
                    throw new Exception(string.Format("File Informationen vom File '{0}' können nicht ermittelt werden!", logPath), ex.InnerException);
                }
            }

            // Write to log
            _logTrace.WriteLine(message);
            string exceptionMessage = ExceptionFormatter.FormatException(exc);
            _logTrace.WriteLine(exceptionMessage);
            _logTrace.WriteLine("------------------------------------------------------");
        }
        #endregion

        /// <summary>
        /// dispose
        /// </summary>
        public void Dispose()
        {
            _logTrace.Close();
        }
    }
}
