/*
 * Holds one document's information and a root drive, resolves the path of the file a subclass
 * opens, and offers static helpers that turn a GKZ digit string into a key string. Initialize, or
 * the two property setters, must run before GetWorkingFile, because that method reads both fields.
 * Subclasses supply OpenApplication. CreateKey takes its multiplier from GetFaktor and shifts each
 * character with VerschiebeChar.
 */
using System;
using System.IO;
using Solrivex.Common;
using Solrivex.IO;
using Path = System.IO.Path;

namespace SmartFilesCommon
{
    /// <summary>
    /// Basisklasse
    /// </summary>
    public abstract class Base
    {
        #region fields
        /// <summary>
        /// This value replaces the %#ROOTDRIVE#% token in the destination path; if it is left null,
        /// string.Replace removes the token instead.
        /// </summary>
        private string _rootDrive;
        private DocumentInformation _documentInformation;
        #endregion

        /// <summary>
        /// do TaskDef
        /// </summary>
        public abstract void OpenApplication();

        #region public propertys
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
        public DocumentInformation DocumentInformation
        {
            set { this._documentInformation = value; }
            get { return this._documentInformation; }
        }
        #endregion

        #region Initialize
        /// <summary>
        /// Initialize
        /// </summary>
        /// <param name="documentInformation">documentInformation</param>
        /// <param name="rootDrive">rootDrive</param>
        public void Initialize(DocumentInformation documentInformation, string rootDrive)
        {
            this._documentInformation = documentInformation;
            this._rootDrive = rootDrive;
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// GetWorkingFile
        /// </summary>
        /// <returns>string</returns>
        public string GetWorkingFile()
        {
            string workingFile = null;

            try
            {
                if (this._documentInformation != null)
                {
                    // Only the first entry of Documents is used, and an empty list throws here.
                    // The catch below wraps that exception and both thrown below, so callers
                    // always get the generic message with the specific cause as InnerException.
                    workingFile = Path.Combine(this._documentInformation.Documents[0].DestinationFilePath.Replace("%#ROOTDRIVE#%", this._rootDrive), this._documentInformation.Documents[0].DestinationFileName);
                    if (!System.IO.File.Exists(workingFile))
                    {
                        throw new SolrivexCommonException(string.Format("Die Datei '{0}' konnte nicht gefunden werden!", workingFile));
                    }
                }
                else
                {
                    throw new SolrivexCommonException("Es wurden keine Dokumentinformationen übergeben (Initialisierung fehlt)!");
                }
            }
            catch (Exception ex)
            {
                throw new SolrivexCommonException("Fehler bei der Ermittelung des zu öffnenden Files!", ex);
            }
            return workingFile;
        }
        #endregion

        #region Crypto für GKZ
        public static string CreateKey(string gkz, string valueXML)
        {
            int faktor = GetFaktor(gkz);
            string key = "";

            // Each character is shifted by the GKZ digit at index i mod 5 plus faktor*i*3. The
            // first five results are prepended, so they come out reversed, and later ones are
            // appended: for example, "ABCDEF" yields the shifted E, D, C, B, A and then F. A
            // non-digit in the used gkz positions makes int.Parse throw.
            for (int i = 0; i < valueXML.ToCharArray().Length; i++)
            {
                int i2 = i;

                while (i2 > 4)
                    i2 = i2 - 5;


                int gkzStelle = int.Parse(gkz[i2].ToString());
                
                char toverschieben = valueXML[i];
                if (i > 4)
                {
                    key += VerschiebeChar(toverschieben, gkzStelle + (faktor * (i * 3)));
                }
                else
                {
                    key = VerschiebeChar(toverschieben, gkzStelle + (faktor * (i * 3))) + key;
                }
            }

            return key;
        }
        public static int GetFaktor(string gkz)
        {
            int faktor = 0;
            for (int i = 0; i < gkz.ToCharArray().Length; i++)
            {
                // Example for "12345": 1, then 1*1+2+1=4, 4*2+3+2=13, 13*3+4+3=46, 46*4+5+4=193.
                faktor = faktor * i + int.Parse(gkz[i].ToString()) + i;
            }
            return faktor;
        }
        public static char VerschiebeChar(char toVersch, int count)
        {
            char res = Convert.ToChar(Convert.ToInt16(toVersch) + count);
            // Codes above 90 ('Z') are reduced by 26 until they fit, so 'Y' shifted by 3 gives 92
            // and then 66 ('B'); codes at or below 90 are left as they are.
            while (Convert.ToInt16(res) > 90)
            {
                res = Convert.ToChar(Convert.ToInt16(res) - 26);
            }

            return res;
        }
        #endregion

    }
}
