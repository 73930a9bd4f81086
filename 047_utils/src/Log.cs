/*
 * Writes categorized log messages asynchronously. LogMessage looks up a matching category read
 * from an XML config file, prefixes the text and queues it; one background thread drains the queue
 * into each category's file. The config at Exam.Logging under LogRoot is re-read whenever its
 * write time is newer than the last read. If the file is absent, every category is dropped and no
 * message is queued. Error-level messages are also appended at once to a critical-errors file,
 * whatever the config says. A single shared instance, made on first use, starts the worker thread,
 * which exits once disposal is requested and the queue is empty.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.Text.RegularExpressions;
using System.IO;
using System.Threading;
using System.Xml;

namespace utils
{
    public class Log : IDisposable
    {

        /// <summary>
        /// Fallback used when a category's Levels attribute enables nothing, so such a category
        /// logs every one of these levels.
        /// </summary>
        public static LogLevel AllLogLevels = LogLevel.Verbose | LogLevel.Error | LogLevel.Serialize
                                     | LogLevel.Backend | LogLevel.UI
                                     | LogLevel.Comms | LogLevel.FileTransfer | LogLevel.Impersonate;

        /// <summary>
        /// Uses the C: drive root when the path separator is a backslash, as on Windows, and the
        /// temp folder elsewhere; the config and critical-error paths below are built on this root.
        /// </summary>
        public static readonly string LogRoot = Path.DirectorySeparatorChar == '\\' ? "C:/" : Path.GetTempPath();
        public static readonly string LogFileLocation = Path.Combine(LogRoot, "Exam.Logging");
        public static readonly string ErrorLoggingFile = Path.Combine(LogRoot, "TaltetraCriticalErrors.txt");
        /// <summary>
        /// Categories loaded from the config. Reloads clear and refill this list while lookups
        /// iterate it, so both lock on the list itself.
        /// </summary>
        protected static List<LogCategory> cats = new List<LogCategory>();
        private static int iRefCount = 0;
        public static Thread thLogWorkerThread = null;
        private static Log staticLog = null;
        private static DateTime LogFileLastReadin = DateTime.MinValue;
        internal static void LogLoggingError(string str)
        {
            LogCritialError("Error in Log " + str);
        }

        private static readonly object oCriticalLock = new object();
        /// <summary>
        /// Appends one timestamped line directly, without the queue or any category; the lock
        /// serializes appends coming from different threads.
        /// </summary>
        public static void LogCritialError(string str)
        {
            lock (oCriticalLock)
                File.AppendAllText(ErrorLoggingFile, DateTime.Now.ToString("yyMMdd hh:mm:ss") + " " + str + Environment.NewLine);
        }

        private static void LogLog(string text)
        {
            string fileName = "C:/loglog.txt";
            File.AppendAllText(fileName, text + Environment.NewLine);
        }

        private void Log_Dispose(object sender, EventArgs e)
        {
            Dispose();
            staticLog = null;
        }

        /// <summary>
        /// Lazily creates the single shared instance; later calls return the same object, so the
        /// constructor, and with it the worker thread start, runs once.
        /// </summary>
        public static Log createLog()
        {
            if (staticLog == null)
            {
                staticLog = new Log();
            }
            return staticLog;
        }

        /// <summary>
        /// Loads the config, counts the reference and starts the background writer thread;
        /// IsBackground keeps that thread from holding the process open at exit.
        /// </summary>
        private Log()
        {
            checkAndLoadloggingdetail();
            iRefCount++;
            if (thLogWorkerThread == null)
            {
                thLogWorkerThread = new Thread(new ThreadStart(thLogging));
                thLogWorkerThread.Priority = ThreadPriority.Normal;
                thLogWorkerThread.IsBackground = true;
                thLogWorkerThread.Start();
            }
        }
        /// <summary>
        /// Entry point for all logging. It makes sure the worker exists, reloads the config if it
        /// changed, then queues the message. Formatting with args happens here only for Error
        /// level; otherwise the worker thread does it.
        /// </summary>
        public static void LogMessage(string szCategoryName, LogLevel level, string format, params object[] args)
        {
            createLog();    // ensure always a log to nym
            checkAndLoadloggingdetail();
            // Error messages reach the critical-errors file even when no category matches and the
            // queue step drops them.
            if (level == LogLevel.Error)
            {
                LogCritialError(String.Format(format, args));
            }
            QueueMessage(szCategoryName, level, format, args);

        }

        /// <summary>
        /// Reloads only when the file's last write time is later than the time recorded after the
        /// last successful read, so an unchanged config costs one file check per message.
        /// </summary>
        private static void checkAndLoadloggingdetail()
        {
            if (File.Exists(LogFileLocation))
            {
                DateTime LogFilestamp = new FileInfo(LogFileLocation).LastWriteTimeUtc;
                if (LogFilestamp.CompareTo(LogFileLastReadin) > 0)
                {
                    // clear out the current lot
                    lock (cats)
                    {
                        cats.Clear();
                        readLogCfgFile(LogFileLocation);
                    }
                }
            }
            else
            {
                // no file - clear out everything
                lock (cats) cats.Clear();
            }
        }



        /// <summary>
        /// Parses the config as a flat stream of nodes. A Logging element supplies FileName, and a
        /// Cat element supplies Name and Levels. A category is completed by saveLogCat when the
        /// next Logging or Cat node is met; closing tags count, since they carry the same name. A
        /// category is only saved if both a name and a file name are set.
        /// </summary>
        private static void readLogCfgFile(string szPath)
        {
            try
            {
                if (File.Exists(szPath))
                {
                    string szLogName = null, szFNume = null;
                    LogLevel lvl = LogLevel.None;
                    XmlTextReader reader = new XmlTextReader(szPath);
                    // A null resolver keeps the reader from resolving external references in the
                    // config document.
                    reader.XmlResolver = null;
                    while (reader.Read())
                    {
                        switch (reader.Name)
                        {

                            case "Logging":
                                saveLogCat(ref szLogName, ref szFNume, ref lvl);
                                // After any pending category is flushed, the previous Logging
                                // element's file name is forgotten, so each Logging block must set
                                // its own.
                                szFNume = null;
                                if (!reader.HasAttributes) continue;
                                while (reader.MoveToNextAttribute())
                                {
                                    if (reader.Name == "FileName")
                                        szFNume = reader.Value;

                                }
                                reader.MoveToElement();
                                break;
                            case "Cat":
                                saveLogCat(ref szLogName, ref szFNume, ref lvl);
                                if (!reader.HasAttributes) continue;
                                while (reader.MoveToNextAttribute())
                                {
                                    switch (reader.Name)
                                    {
                                        case "Name":
                                            szLogName = reader.Value;
                                            break;
                                        case "Levels":
                                            // Levels is a string of '0' and '1' characters. The
                                            // character at position i enables the distinct
                                            // LogLevel value at index i+1 in enum order, so the
                                            // first value can never be selected. For example,
                                            // "011" ORs in the values at indexes 2 and 3.
                                            // Characters beyond the available values are ignored.
                                            Array levels = Enum.GetValues(typeof(LogLevel)).Cast<LogLevel>().Distinct().ToArray();
                                            char[] values = reader.Value.ToCharArray();
                                            for(int i=0; i<values.Length && i+1< levels.Length; i++)
                                            {
                                                if(values[i]=='1')
                                                {
                                                    LogLevel newlog = (LogLevel)levels.GetValue(i + 1);
                                                    lvl |= newlog;
                                                }
                                            }
                                            break;

                                    }
                                }
                                reader.MoveToElement();
                                break;

                        }
                    }
                    reader.Close();
                    // Recorded only after a complete read, so a failed parse keeps the old
                    // timestamp and the file is tried again on the next message.
                    LogFileLastReadin = new FileInfo(szPath).LastWriteTimeUtc;
                }
            }
            catch (Exception e)
            {
                LogLoggingError(String.Format("Exception reading Log Config File error={0}", e.ToString()));
            }
        }

        /// <summary>
        /// Adds the pending category, then resets the name and levels. The file name is kept, so
        /// several Cat elements in one Logging block share it. A category with no levels gets
        /// AllLogLevels.
        /// </summary>
        private static void saveLogCat(ref string catNameToSave, ref string filenameToSave, ref LogLevel LevelsToSave)
        {

            //flush out the current detail - go to begin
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


        /// <summary>
        /// Treats each CategoryName as a case-insensitive regular expression anchored at both ends,
        /// so a name such as "exam.*" covers "exam.serializeHelper". Returns null for a null or
        /// empty name.
        /// </summary>
        private static LogCategory getFromListByName(string szCat, LogLevel level)
        {
            LogCategory toReturn = null;
            if (String.IsNullOrEmpty(szCat)) return null;
            lock (cats)
            {
                int iClosestTo = -1;
                foreach (LogCategory p in cats)
                {
                    if (p != null)
                    {
                        MatchCollection mc = System.Text.RegularExpressions.Regex.Matches(szCat, "^" + p.CategoryName + "$",RegexOptions.IgnoreCase);
                        if (mc.Count > 0)
                        {
                            foreach (Match m in mc)
                            {
                                // An anchored match always starts at index 0, and iClosestTo
                                // begins at -1. So the first category in list order that matches
                                // and has the level enabled wins, and later matches cannot replace
                                // it.
                                if (iClosestTo < m.Index && p.LevelEnabled(level))
                                {
                                    toReturn = p;
                                    iClosestTo = m.Index;
                                }
                            }
                        }
                    }
                }

                return toReturn;
            }
        }

        /// <summary>
        /// Each entry is {category, level, format}, or {category, level, format, args} when there
        /// are arguments; the worker tells the two apart by length.
        /// </summary>
        public static Queue<object[]> MessageQueue = new Queue<object[]>();
        private static object oMessageQueueLock = new object();
        private static void QueueMessage(string name, LogLevel level, string format, params object[] args)
        {
            LogCategory cat = getFromListByName(name, level);

            // Messages with no matching enabled category are dropped here, before any prefixing or
            // formatting.
            if (cat == null)
            {
                return;
            }

            // Prefix example: category "exam", level Backend and thread 7 give "exam Backend
            // thread~7~" plus two tabs, followed by the original format. The args therefore keep
            // their original placeholder numbers.
            format = name + " " + level.ToString() + " thread~" + Thread.CurrentThread.ManagedThreadId.ToString() + "~\t\t" + format;
            lock (oMessageQueueLock)
            {
                if (args == null || args.Length == 0)
                {
                    MessageQueue.Enqueue(new Object[] { cat, level, format });
                }
                else
                {
                    MessageQueue.Enqueue(new Object[] { cat, level, format, args });
                }
            }
        }

        private static bool bDisposing = false;
        /// <summary>
        /// Worker loop: polls the queue about every millisecond, takes one entry under the lock and
        /// writes it through its category. After disposal is requested it keeps running until the
        /// queue is empty.
        /// </summary>
        private void thLogging()
        {
            while (bDisposing == false || MessageQueue.Count > 0)
            {
                if (MessageQueue.Count > 0)
                {
                    Object[] arrToLog = null;
                    lock (oMessageQueueLock)
                    {
                        arrToLog = MessageQueue.Dequeue();
                    }
                    if (arrToLog != null)
                    {
                        if (arrToLog.Length == 4)
                        {
                            ((LogCategory)arrToLog[0]).WriteLn((LogLevel)arrToLog[1], (string)arrToLog[2], (object[])arrToLog[3]);
                        }
                        else if (arrToLog.Length == 3)
                        {
                            ((LogCategory)arrToLog[0]).WriteLn((LogLevel)arrToLog[1], (string)arrToLog[2], new object[0]);
                        }
                    }
                }
                Thread.Sleep(1);
            }
        }

        /// <summary>
        /// Decrements the reference count. At zero or below, it only sets the flag that lets the
        /// worker exit once the queue drains; it does not wait for the worker.
        /// </summary>
        public void Dispose()
        {
            iRefCount--;
            if (iRefCount <= 0)
            {
                bDisposing = true;
            }
        }
    }
}
