/*
 * Writes log lines for one category to a per-day file, keeping only the levels enabled in its flag
 * set. Log builds these objects from its config file and matches a message's category against
 * CategoryName as a regular expression. Its worker thread then calls WriteLn, which opens, appends
 * to and closes the file on every call.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.IO;

namespace utils
{
    public class LogCategory
    {
        /// <summary>
        /// Set through ClearFileOnNextWrite. The next WriteLn deletes the file used by the previous
        /// write and then resets the flag, so one request clears the file only once.
        /// </summary>
        private bool _bClearFileOnNextWrite = false;

        private LogLevel _enabledLevels;

        /// <summary>
        /// Rebuilt on every WriteLn, so output moves to a new file when the date changes. It is
        /// null until the first write, so a clear requested before then deletes nothing.
        /// </summary>
        private String filenameFullLogPath;

        public bool DisplayTime
        {
            get { return bAddTimeToMessage; }
            set { bAddTimeToMessage = value; }
        }

        private bool bAddTimeToMessage = true;

        public bool ClearFileOnNextWrite
        {
            set { _bClearFileOnNextWrite = value; }
        }

        private string _categoryName = String.Empty;
        public string CategoryName
        {
            get { return _categoryName; }
            set { _categoryName = value; }
        }

        private string _FileName = String.Empty;
        public string FileName
        {
            get { return _FileName; }
            set { _FileName = value; }
        }

        public LogLevel EnabledLevels
        {
            get { return _enabledLevels; }
            set { _enabledLevels = value; }
        }

        /// <summary>
        /// logLevels is a set of flags; Log passes all of its levels when the config line gave
        /// none.
        /// </summary>
        public LogCategory(String szName, String szFileName, LogLevel logLevels)
        {
            _categoryName = szName;
            _FileName = szFileName;
            _enabledLevels = logLevels;
        }

        private void CreateFileName()
        {
            String szApp = "Client";
            if (Application.ExecutablePath.ToLowerInvariant().Contains("server"))
                szApp = "Server";

            DateTime dtDate = DateTime.Today;
            
            // For example, FileName "exam" on the client gives <Log.Root>taltetraClient_exam_2024-01-31.log
            // for that date.
            filenameFullLogPath = String.Format("{0}_{1}.log", Log.Root + "taltetra" + szApp + "_" + _FileName, dtDate.ToString("yyyy-MM-dd"));
        }

        public void WriteLn(LogLevel level, String format, params object[] args)
        {

            try
            {
                if (_bClearFileOnNextWrite)
                {
                    if (filenameFullLogPath != null && File.Exists(filenameFullLogPath))
                        File.Delete(filenameFullLogPath);

                    _bClearFileOnNextWrite = false;
                }

                CreateFileName();

                // Each line is prefixed with the local long time when DisplayTime is on.
                if (LevelEnabled(level))
                {
                    using (TextWriter tw = File.AppendText(filenameFullLogPath))
                    {
                        StringBuilder sb = new StringBuilder();
                        if (bAddTimeToMessage)
                        {
                            sb.Append(DateTime.Now.ToLongTimeString());
                            sb.Append(" ");
                        }

                        // With no arguments the text is appended verbatim, so braces in it are not
                        // read as format items.
                        if (args.Length > 0)
                        {
                            sb.AppendFormat(format, args);
                        }
                        else
                        {
                            sb.Append(format);
                        }

                        tw.WriteLine(sb.ToString());
                        tw.Flush();
                    }
                }
            }
            catch (Exception exp)
            {
                // Write failures never reach the calling worker thread; they go to the critical
                // error file through Log.
                Log.LogLoggingError(String.Format("Exception writing loglevel={0} log={1} \nexp={2}", level, format, exp.ToString()));
            }
        }

        /// <summary>
        /// True only when every bit of level is enabled, so a combined level needs all of its
        /// flags. For example, with Error|UI enabled, Error passes and Error|Comms fails.
        /// </summary>
        public Boolean LevelEnabled(LogLevel level)
        {
            return ((level & _enabledLevels) == level);
        }
    }
}
