using System;

namespace RenreZo
{
    public class clsUtils
    {
        public delegate void delString(string str);
        public delegate void delEmpty();
        private const string debugFile = "C:\\DebugLog.txt";
        private const string criticalErrorsFile = "C:\\TaltetraCriticalErrors.txt";

        /// <summary>
        /// "*" becomes ".+", which matches at least one character, and "?" matches exactly one.
        /// There are no anchors. For example, "a*.txt" becomes "a.+\.txt".
        /// </summary>
        public static string ConvertWildcardToRegex(string searchStr)
        {
            searchStr = System.Text.RegularExpressions.Regex.Escape(searchStr).Replace(@"\*", ".+").Replace(@"\?", ".");
            return searchStr;
        }

        /// <summary>
        ///     Writes a message to the debug log file C:\DebugLog.txt.
        /// </summary>
        /// <param name="pText">The text to log.</param>
        public static void LogToFile(string pText, string pFileName = debugFile)
        {
            // Any error while logging is swallowed, so a failed write never reaches the caller.
            System.IO.StreamWriter sr = null;

            try
            {
                sr = System.IO.File.AppendText(pFileName);
                sr.AutoFlush = true;
                // "hh" is a 12-hour clock with no AM/PM marker, so morning and evening times look
                // the same.
                sr.WriteLine(DateTime.Now.ToString("yyyy-MM-dd hh:mm:ss") + "\t" + pText);
            }
            catch (Exception ex)
            {
                // Do nothing, we can't afford any errors in the taltetra log 
            }
            finally
            {
                if (sr != null)
                {
                    sr.Close();
                    sr.Dispose();
                }
            }
        }

        /// <summary>
        ///     Writes a critical error to C:\TaltetraCriticalErrors.txt.
        /// </summary>
        /// <param name="pText"></param>
        /// <remarks>This should be used for errors which will cause Taltetra to fail.</remarks>
        public static void logCriticalError(string pText)
        {
            LogToFile(pText, criticalErrorsFile);
        }
    }
}
