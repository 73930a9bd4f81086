/*
 * Holds one logging category, with its name pattern, base file name and enabled levels, and
 * appends formatted lines to a per-day file for it. Log builds these objects from its config and
 * calls WriteLn from its worker thread. Failures while writing go to the critical-errors file
 * instead of being thrown.
 */
using System;
using System.Text;
using System.IO;
using System.Windows.Forms;


namespace utils
{
    public class LogCategory
    {
        private bool bAddTimeToMessage = true;
        private bool _bClearFileOnNextWrite = false;
        private string _categoryName = string.Empty;
        private string _FileName = string.Empty;
        private LogLevel _enabledLevels = LogLevel.None;
        public bool DisplayTime
        {
            get
            {
                return bAddTimeToMessage;
            }
            set
            {
                bAddTimeToMessage = value;
            }
        }

        /// <summary>
        /// Write-only switch. The next WriteLn deletes the file used by the previous write, if
        /// there was one, before appending.
        /// </summary>
        public bool ClearFileOnNextWrite { set { _bClearFileOnNextWrite = value; } }

        public string CategoryName
        {
            get { return _categoryName; }
            set { _categoryName = value; }
        }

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

        public LogCategory(string szName, string szFileName, LogLevel logLevels)
        {
            _categoryName = szName;
            _FileName = szFileName;
            _enabledLevels = logLevels;
        }


        string filenameFullLogPath;
        /// <summary>
        /// Recomputed on every write, so the date in the name follows the current day. For example,
        /// FileName "exam" in an executable whose path contains "server" gives
        /// LogRoot/taltetraServer_exam_yyyy-MM-dd.log, with the date filled in.
        /// </summary>
        private void CreateFileName()
        {
            string clientOrServer = "Client";
            if (Application.ExecutablePath.ToLowerInvariant().Contains("server"))
            {
                clientOrServer = "Server"; 
            }

            DateTime now = DateTime.Today; // new day every day for log-filename
            filenameFullLogPath = String.Format("{0}_{1}.log", Path.Combine(Log.LogRoot, "taltetra" + clientOrServer) + "_" + _FileName, now.ToString("yyyy-MM-dd"));
        }

        public void WriteLn(LogLevel level, string format, params object[] args)
        {
            try
            {
                if (_bClearFileOnNextWrite)
                {
                    // Before the first write no path has been computed, so nothing is deleted.
                    if (filenameFullLogPath != null && File.Exists(filenameFullLogPath))
                    {
                        File.Delete(filenameFullLogPath);
                    }
                    _bClearFileOnNextWrite = false;
                }

               CreateFileName();

                if (LevelEnabled(level))
                {
                    using (TextWriter tw = File.AppendText(filenameFullLogPath))
                    {
                        StringBuilder logMessage = new StringBuilder();
                        if (bAddTimeToMessage)
                        {
                            logMessage.Append(DateTime.Now.ToLongTimeString());
                            logMessage.Append(" ");
                        }
                        // Without args the format is written as is, so braces in it are not
                        // treated as placeholders.
                        if (args.Length > 0)
                        {
                            logMessage.AppendFormat(format, args);
                        }
                        else
                        {
                            logMessage.Append(format);
                        }
                        tw.WriteLine(logMessage.ToString());
                        tw.Flush();
                    }

                }
            }
            catch (Exception e)
            {
                Log.LogLoggingError(string.Format("Exception writing loglevel={0} log={1} \nexp={2}", level, format, e.ToString()));
            }
        }


        /// <summary>
        /// True only when every bit of level is enabled. With Error and UI enabled, Error passes
        /// but Error|Backend does not.
        /// </summary>
        public bool LevelEnabled(LogLevel level)
        {
            return (level & _enabledLevels) == level;
        }


    }
}
