using System;
using System.Collections.Generic;
using System.IO;
using System.Collections;
using System.Windows.Forms;
using System.Threading;
using System.Xml;
using System.Text.RegularExpressions;

namespace utils
{
    /// <summary>
    /// Class representing a loging category, levels and outputs
    /// </summary>
    public class Log : IDisposable
    {
        /// <summary>
        /// Place where all the logging file settings are.
        /// </summary>
        public static readonly string LogFileLocation = Root + "Exam.Logging";

        public static readonly string ErrorLoggingFile = Root + "TaltetraCriticalErrors.txt";

        /// <summary>Folder of the log files: C:/ on Windows, the temp folder elsewhere.</summary>
        public static string Root { get { return Path.DirectorySeparatorChar == '\\' ? @"C:/" : Path.GetTempPath(); } }

        /// <summary>
        /// Used when a config category lists no levels, so that it logs everything.
        /// </summary>
        public static LogLevel AllLogLevels = LogLevel.Verbose | LogLevel.Error | LogLevel.Serialize | LogLevel.Backend |
                                      LogLevel.UI | LogLevel.Comms | LogLevel.FileTransfer | LogLevel.Impersonate;

        /// <summary>List of all active log categories.</summary>
        protected static List<LogCategory> cats = new List<LogCategory>();

        /// <summary>
        /// Counts Log constructions. Dispose lowers it, and once it reaches zero the worker drains
        /// the queue and stops.
        /// </summary>
        private static int iRefCount = 0;

        /// <summary>the thread that does the background loging.</summary>
        public static Thread thLogWorkerThread = null;

        internal static void LogLoggingError(string str)
        {
            LogCritialError("Error in Log " + str);
        }

        public static void LogCritialError(string str)
        {
            // Written synchronously, without the queue, so errors reach disk even when no category
            // is configured.
            File.AppendAllText(ErrorLoggingFile, DateTime.Now.ToString("yyMMdd hh:mm:ss") + " " + str + Environment.NewLine);
        }

        private static void LogLog(string text)
        {
            File.AppendAllText(Root + "loglog.txt", text + Environment.NewLine);
        }

        static Log staticLog = null;
        static DateTime LogFileLastReadin = DateTime.MinValue;

        /// <summary>
        /// Returns the shared Log, creating it on first use. It is locked, so two threads calling
        /// it at once build one Log and start one worker.
        /// </summary>
        public static Log createLog()
        {
            lock (oQLock)
            {
                if (staticLog == null)
                {
                    staticLog = new Log();
                }
            }
            return staticLog;
        }

        /// <summary>constructor - private to prevent external instances.</summary>
        private Log()
        {
            // Loads the config before the worker starts, so categories exist before messages are
            // queued.
            checkAndLoadloggingdetail();

            // Check the count after to check inc counter to check if exist.
            iRefCount++;

            // Only one worker thread is started for the whole process. It is a background thread,
            // so it never keeps the application alive.
            if (thLogWorkerThread == null)
            {
                thLogWorkerThread = new Thread(new ThreadStart(this.thLogging));
                thLogWorkerThread.Priority = ThreadPriority.Lowest;
                thLogWorkerThread.IsBackground = true;
                thLogWorkerThread.Start();
            }
        }

        private void Log_Dispose(object sender, EventArgs e)
        {
            this.Dispose();
            staticLog = null;

        }

        #region Static Wrapper Methods

        /// <summary>writes out log information.</summary>
        /// <param name="szCategoryName">Category to log to.</param>
        /// <param name="level">Level of log to write to.</param>
        /// <param name="format">a format for the log</param>
        /// <param name="args">arguments for the log format.</param>
        public static void LogMessage(string szCategoryName, LogLevel level, string format, params object[] args)
        {
            // Ensures the worker thread exists before any message is queued.
            createLog();

            // Re-reads the config only when its file has changed, so edits apply without a
            // restart.
            checkAndLoadloggingdetail();

            // Errors are also written straight to the critical error file, whether or not a
            // category accepts them. Without arguments the text is written as it is, as the
            // worker writes it.
            if (level == LogLevel.Error)
            {
                LogCritialError(args == null || args.Length == 0 ? format : string.Format(format, args));
            }

            QueueMessage(szCategoryName, level, format, args);
        }

        #endregion

        /// <summary>
        /// Reloads the categories when the config file's last write time is newer than the last
        /// read. If the file is missing, all categories are dropped and logging stops.
        /// </summary>
        private static void checkAndLoadloggingdetail()
        {
            // getFromListByName reads the list under this lock, and any thread may log at any time.
            lock (cats)
            {
                if (File.Exists(LogFileLocation))
                {
                    DateTime fileLastChanged = new FileInfo(LogFileLocation).LastWriteTimeUtc;
                    DateTime lastread = LogFileLastReadin;
                    int resultOfCompare = fileLastChanged.CompareTo(lastread);

                    // fileLastChanged is after we last read in the config.
                    if (resultOfCompare > 0)
                    {
                        cats.Clear();

                        readLogCfgFile(LogFileLocation);
                    }
                }
                else
                {
                    cats.Clear();
                
                }
            }
        }

        /// <summary>
        /// Parses a config of Logging elements with a FileName attribute and Cat elements with Name
        /// and Levels attributes. Each Cat uses the most recent FileName. Levels is a string of
        /// '0'/'1' flags, where position j turns on the (j+1)th LogLevel value.
        /// </summary>
        private static void readLogCfgFile(string szPath)
        {
            try
            {
                if (File.Exists(szPath))
                {
                    string readFileName = null;
                    string readCatName = null;
                    LogLevel readLevels = LogLevel.None;

                    XmlTextReader r = new XmlTextReader(szPath);
                    // With no resolver, external entities and DTDs are not fetched.
                    r.XmlResolver = null;
                    while (r.Read())
                    {
                        switch (r.Name)
                        {
                            // A new Logging element first flushes any pending category under the
                            // old file name.
                            case "Logging":
                                // see if we already have something to write.
                                saveLogCat(ref readCatName, ref readFileName, ref readLevels);
                                readFileName = null;

                                if (r.HasAttributes)
                                {
                                    while (r.MoveToNextAttribute())
                                    {
                                        switch (r.Name)
                                        {
                                            case "FileName":
                                                readFileName = r.Value;
                                                break;
                                        }
                                    }
                                    r.MoveToElement();
                                }
                                break;
                            case "Cat":

                                // Each Cat start element saves the previous pending category
                                // before reading its own attributes.
                                saveLogCat(ref readCatName, ref readFileName, ref readLevels);

                                if (r.HasAttributes)
                                {
                                    while (r.MoveToNextAttribute())
                                    {
                                        switch (r.Name)
                                        {
                                            case "Name":
                                                readCatName = r.Value;
                                                break;
                                            case "Levels":
                                                Array levels = System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Distinct((LogLevel[])Enum.GetValues(typeof(LogLevel))));
                                                char[] chLevels = r.Value.ToCharArray();

                                                // -1 so that we don't get LogLevel.None being read in.
                                                for (int j = 0; j < chLevels.Length && j + 1 < levels.Length; j++)
                                                {
                                                    if (chLevels[j] == '1')
                                                    {
                                                        LogLevel lvl = (LogLevel)levels.GetValue(j + 1);

                                                        // For example, "101" enables the 1st and 3rd values
                                                        // after None.
                                                        readLevels = readLevels | lvl;
                                                    }
                                                }
                                                break;
                                        }
                                    }
                                    r.MoveToElement();
                                }
                                break;
                        }
                    }

                    r.Close();

                    // record the version of the file that we read in.
                    LogFileLastReadin = new FileInfo(szPath).LastWriteTimeUtc;
                }
            }
            catch (Exception exp)
            {
                LogLoggingError(String.Format("Exception reading Log Config File error={0}", exp.ToString()));
            }
        }

        /// <summary>
        /// Adds a category only when both a name and a file are known. It clears the name and
        /// levels but keeps the file name, so later Cats can share it.
        /// </summary>
        private static void saveLogCat(ref string catNameToSave, ref string filenameToSave, ref LogLevel LevelsToSave)
        {
            // allow category with no levels assuming that they want all levels.
            if (catNameToSave != null && filenameToSave != null)
            {
                if (LevelsToSave == LogLevel.None)
                {
                    LevelsToSave = AllLogLevels;
                }

                cats.Add(new LogCategory(catNameToSave, filenameToSave, LevelsToSave));
                
                catNameToSave = null;
                LevelsToSave = LogLevel.None;
            }
        }

        /// <summary>returns the instance of a named category.</summary>
        private static LogCategory getFromListByName(string szCat, LogLevel level)
        {
            if (String.IsNullOrEmpty(szCat))
                return null;

            lock (cats)
            {
                int maxMatch = -1;
                LogCategory bestCat = null;

                // attempt pattern matching here. 
                foreach (LogCategory cat in cats)
                {
                    if (cat != null)
                    {
                        MatchCollection mc = Regex.Matches(szCat, "^" + cat.CategoryName + "$", RegexOptions.IgnoreCase);

                        if (mc.Count > 0)
                        {
                            foreach (Match match in mc)
                            {
                                if (maxMatch < match.Index && cat.LevelEnabled(level))
                                {
                                    bestCat = cat;
                                    maxMatch = match.Index;
                                }
                            }
                        }
                    }
                }

                return bestCat;
            }
        }

        public static Queue<Object[]> Q = new Queue<object[]>();
        static Object oQLock = new object();
        
        /// <summary>
        /// Drops the message when no category accepts the name and level. Otherwise it adds the
        /// name, level and thread id to the front of the format and queues it for the worker.
        /// </summary>
        private static void QueueMessage(string name, LogLevel level, string format, params object[] args)
        {
            LogCategory cat = getFromListByName(name, level);

            if (cat == null)
                return;
            else
                format = name + " " + LevelName(level) + " thread~" + Thread.CurrentThread.ManagedThreadId + "~" + "\t\t" + format;
            
            lock (oQLock)
            {
                // Messages without arguments are queued with three items so the worker writes the
                // format literally, and braces in it are not treated as placeholders.
                if (args == null || args.Length == 0)
                    Q.Enqueue(new Object[] { cat, level, format });
                else
                    Q.Enqueue(new Object[] { cat, level, format, args });
            }
        }

        /// <summary>
        /// The level's first declared name: LogLevel also carries the other names the parts log with,
        /// and the enum's ToString may give any name of a value.
        /// </summary>
        private static string LevelName(LogLevel level)
        {
            foreach (System.Reflection.FieldInfo f in typeof(LogLevel).GetFields(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Static))
                if ((LogLevel)f.GetValue(null) == level)
                    return f.Name;
            return level.ToString();
        }

        static bool bDisposing = false;

        private void thLogging()
        {
            // Keeps running after disposal until the queue is empty, so queued messages are not
            // lost. Count is read here without the lock.
            while (!bDisposing || Q.Count != 0)
            {
                // Look for things to log from Queue
                if (Q.Count > 0)
                {
                    Object[] entry = null;
                    lock (oQLock)
                    {
                        entry = Q.Dequeue();
                    }

                    if (entry != null)
                    {
                        if (entry.Length == 4)
                        {
                            ((LogCategory)entry[0]).WriteLn((LogLevel)entry[1], (string)entry[2], (object[])entry[3]);
                        }
                        else if (entry.Length == 3)
                        {
                            ((LogCategory)entry[0]).WriteLn((LogLevel)entry[1], (string)entry[2], new object[0]);
                        }
                    
                    }
                }

                // A 1 ms sleep stops the loop from spinning a whole CPU core while idle.
                Thread.Sleep(1);
            }
        }

        /// <summary>disposes of the log.</summary>
        public void Dispose()
        {
            // Lowers the shared reference count; the last release signals the worker to finish.
            iRefCount--;

            if (iRefCount <= 0)
                bDisposing = true;
        }
    }
}
