using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using TaltetraCommon;

namespace LogViewerDll
{
    /// <summary>
    ///     One row of a report: how often (or, for window time, how many seconds) a caption was found.
    /// </summary>
    public class ReportResult
    {
        public int Count { get; set; }
        public string Caption { get; set; }
    }

    /// <summary>
    ///     Answers the LogManager_Client requests from the text logs under LogFileDirectory:
    ///     TEXT\[yyyy-MM-dd]\[user].txt, one entry a line, fields separated by Chr(1):
    ///     EntryTime, LogEntryType number, PCName, LogonTime, then the entry's own fields
    ///     (window: caption, handle, OPEN|CLOSED; application: path, process id, OPEN|CLOSED;
    ///     website: URL, IP address; printout: title, printer, colour, copies, pages;
    ///     deleted file: name; violation: sub type, reason, screenshot, recording location,
    ///     alert consoles, email users, false positive, notes, severity).
    ///     Screenshots lie in Images\ beside TEXT\.
    /// </summary>
    public class LogManager_Server
    {
        private readonly HashSet<int> _cancelledReports = new HashSet<int>();

        public string LogFileDirectory { get; set; } = "";

        private string TextDirectory => Path.Combine(LogFileDirectory, "TEXT");

        #region Logs

        public string GetDates_Serialize()
        {
            var dates = new List<string>();
            if (Directory.Exists(TextDirectory))
                dates = Directory.GetDirectories(TextDirectory).Select(Path.GetFileName).Where(d => IsDate(d)).ToList();
            dates.Sort((a, b) => DateTime.Parse(a).CompareTo(DateTime.Parse(b)));
            return clsXMLSerialise.Serialise(dates, null);
        }

        public string GetUsersShort_Serialize(string strDate)
        {
            return clsXMLSerialise.Serialise(GetUsers(strDate), null);
        }

        public string GetPCsUsed_Serialize(string strDate, string strUser)
        {
            return clsXMLSerialise.Serialise(ReadLog(strDate, strUser).ListPCsUsed, null);
        }

        public string GetLogonTimes_Serialize(string strPC, string strUser, string strDate, string strStartTime, string strEndTime)
        {
            var times = ReadLog(strDate, strUser).ListLogonAndComputerList
                .Where(e => e.PCName == strPC).Select(e => e.LogonTime).Distinct().ToList();
            return clsXMLSerialise.Serialise(times, null);
        }

        public string GetEntries_Application_Serialize(string strDate, string strUser) => clsXMLSerialise.Serialise(ReadLog(strDate, strUser).ListAppEntry, null);

        public string GetEntries_DeletedFile_Serialize(string strDate, string strUser) => clsXMLSerialise.Serialise(ReadLog(strDate, strUser).ListDeletedFileEntry, null);

        public string GetEntries_PrintedDoc_Serialize(string strDate, string strUser) => clsXMLSerialise.Serialise(ReadLog(strDate, strUser).ListPrintedDocEntry, null);

        public string GetEntries_URLs_Serialize(string strDate, string strUser) => clsXMLSerialise.Serialise(ReadLog(strDate, strUser).ListURLEntry, null);

        public string GetEntries_Violation_Serialize(string strDate, string strUser) => clsXMLSerialise.Serialise(ReadLog(strDate, strUser).ListViolationEntry, null);

        public string GetEntries_WindowsCaptions_Serialize(string strDate, string strUser) => clsXMLSerialise.Serialise(ReadLog(strDate, strUser).ListWindowsCaptionEntry, null);

        public string GetViolationsForDate_Serialize(string strDate)
        {
            return clsXMLSerialise.Serialise(GetUsers(strDate).SelectMany(u => ReadLog(strDate, u).ListViolationEntry).ToList(), null);
        }

        public string GetPrintoutsForDate_Serialize(string strDate)
        {
            return clsXMLSerialise.Serialise(GetUsers(strDate).SelectMany(u => ReadLog(strDate, u).ListPrintedDocEntry).ToList(), null);
        }

        #endregion

        #region Search, Report

        public string Search_Serialize(string strWhat, string strWhere, string strStartDate, string strEndDate,
            string strStartTime, string strEndTime, string strSearchType)
        {
            var eWhere = (Enums.SearchOption) int.Parse(strWhere);
            var searchType = (Enums.SearchType) int.Parse(strSearchType);
            var results = new List<Entry_SearchResult>();
            foreach (var log in GetLogs(strStartDate, strEndDate))
                results.AddRange(log.SearchEntries(strWhat, eWhere, strStartDate, strEndDate, strStartTime, strEndTime, searchType));
            return clsXMLSerialise.Serialise(results, null);
        }

        public void CancelReport(int iClientID)
        {
            lock (_cancelledReports) _cancelledReports.Add(iClientID);
        }

        private bool IsCancelled(int iClientID)
        {
            lock (_cancelledReports) return _cancelledReports.Contains(iClientID);
        }

        /// <summary>
        ///     term1 filters the user, term2 the computer; each matches exactly or, when not exact, by its start.
        ///     Returns "" when the report was cancelled meanwhile.
        /// </summary>
        public string Report_Serialize(string strClientID, string strWhat, string strStartDate, string strEndDate,
            string strStartTime, string strEndTime, string strTerm1, string strTerm2, string strExact1, string strExact2)
        {
            var iClientID = int.Parse(strClientID);
            var eWhat = (Enums.SearchOption) int.Parse(strWhat);
            bool bExact1 = bool.Parse(strExact1), bExact2 = bool.Parse(strExact2);
            lock (_cancelledReports) _cancelledReports.Remove(iClientID);

            var counts = new Dictionary<string, int>();
            Action<string, int> add = (caption, n) => counts[caption] = (counts.TryGetValue(caption, out var c) ? c : 0) + n;
            foreach (var log in GetLogs(strStartDate, strEndDate))
            {
                if (IsCancelled(iClientID)) return "";
                if (!TermMatches(log.ShortName, strTerm1, bExact1)) continue;
                Func<Entry, bool> keep = e => TermMatches(e.PCName, strTerm2, bExact2) && InTime(e.EntryTime, strStartTime, strEndTime);
                switch (eWhat)
                {
                    case Enums.SearchOption.URLS:
                        foreach (var e in log.ListURLEntry.Where(keep).Cast<Entry_WebsiteURL>()) add(e.URL, 1);
                        break;
                    case Enums.SearchOption.APPLICATIONS:
                        foreach (var e in log.ListAppEntry.Where(keep).Cast<Entry_Application>().Where(a => a.OpenClosed == "OPEN")) add(e.PathToExe, 1);
                        break;
                    case Enums.SearchOption.WINDOWSCAPTIONS:
                        foreach (var e in log.ListWindowsCaptionEntry.Where(keep).Cast<Entry_WindowCaption>().Where(w => w.OpenClosed == "OPEN")) add(e.WindowName, 1);
                        break;
                    case Enums.SearchOption.LONGESTWINCAP:
                        foreach (var e in log.ListWindowsCaptionEntry.Where(keep).Cast<Entry_WindowCaption>().Where(w => w.TimeOpen.Length > 0))
                            add(e.WindowName, (int) TimeSpan.Parse(e.TimeOpen).TotalSeconds);
                        break;
                    case Enums.SearchOption.COMPUTERSESSIONS:
                    case Enums.SearchOption.USERS:
                        foreach (var session in log.ListLogonAndComputerList.Where(keep).Select(e => e.PCName + (char) 1 + e.LogonTime).Distinct())
                            add(eWhat == Enums.SearchOption.USERS ? log.ShortName : session.Split((char) 1)[0], 1);
                        break;
                }
            }

            var results = counts.Select(kv => new ReportResult {Caption = kv.Key, Count = kv.Value}).ToList();
            return clsXMLSerialise.Serialise(results, null);
        }

        #endregion

        #region Reading the text logs

        private List<string> GetUsers(string strDate)
        {
            var dir = Path.Combine(TextDirectory, strDate);
            var users = new List<string>();
            if (Directory.Exists(dir))
                users = Directory.GetFiles(dir, "*.txt").Select(Path.GetFileNameWithoutExtension).OrderBy(u => u).ToList();
            return users;
        }

        private IEnumerable<LogFile> GetLogs(string strStartDate, string strEndDate)
        {
            DateTime dtStart = DateTime.Parse(strStartDate), dtEnd = DateTime.Parse(strEndDate);
            var dates = clsXMLSerialise.DeSerialise<List<string>>(GetDates_Serialize())
                .Where(d => DateTime.Parse(d) >= dtStart && DateTime.Parse(d) <= dtEnd);
            return dates.SelectMany(d => GetUsers(d).Select(u => ReadLog(d, u)));
        }

        private LogFile ReadLog(string strDate, string strUser)
        {
            var log = new LogFile
            {
                FullPath = Path.Combine(TextDirectory, strDate, strUser + ".txt"), Date = strDate, ShortName = strUser,
                ListAppEntry = new List<Entry_Application>(), ListDeletedFileEntry = new List<Entry_DeletedFile>(),
                ListPrintedDocEntry = new List<Entry_PrintedDocument>(), ListURLEntry = new List<Entry_WebsiteURL>(),
                ListWindowsCaptionEntry = new List<Entry_WindowCaption>(), ListViolationEntry = new List<Entry_Violation>(),
                ListLogonAndComputerList = new List<Entry_LogontimeComputerAndEntryTime>(),
                ListPCsUsed = new List<string>(), ListLogonTimes = new List<string>()
            };
            if (!File.Exists(log.FullPath)) return log;

            foreach (var line in File.ReadAllLines(log.FullPath))
            {
                var f = line.Split((char) 1);
                if (f.Length < 5) continue;
                Entry entry;
                switch ((Enums.LogEntryType) int.Parse(f[1]))
                {
                    case Enums.LogEntryType.WINDOWSCAPTIONS:
                        var w = new Entry_WindowCaption {WindowName = f[4], Handle = Field(f, 5), OpenClosed = Field(f, 6)};
                        log.ListWindowsCaptionEntry.Add(w);
                        entry = w;
                        break;
                    case Enums.LogEntryType.APPLICATIONS:
                        var a = new Entry_Application {PathToExe = f[4], ProcId = Field(f, 5), OpenClosed = Field(f, 6)};
                        log.ListAppEntry.Add(a);
                        entry = a;
                        break;
                    case Enums.LogEntryType.URLS:
                        var u = new Entry_WebsiteURL {URL = f[4], IpAddress = Field(f, 5)};
                        log.ListURLEntry.Add(u);
                        entry = u;
                        break;
                    case Enums.LogEntryType.PRINTEDDOCS:
                        var p = new Entry_PrintedDocument
                        {
                            Title = f[4], PrinterName = Field(f, 5), ColourMono = Field(f, 6), Copies = Field(f, 7),
                            Pages = Field(f, 8), Username = strUser
                        };
                        log.ListPrintedDocEntry.Add(p);
                        entry = p;
                        break;
                    case Enums.LogEntryType.DELETEDFILES:
                        var d = new Entry_DeletedFile {FileName = f[4]};
                        log.ListDeletedFileEntry.Add(d);
                        entry = d;
                        break;
                    case Enums.LogEntryType.VIOLATIONS:
                        var v = new Entry_Violation
                        {
                            SubType = (Enums.ViolationType) Enum.Parse(typeof(Enums.ViolationType), f[4], true),
                            Reason = Field(f, 5), ScreenShot = Field(f, 6), RecordingLocation = Field(f, 7),
                            AlertConsoles = Field(f, 8), EmailUsers = Field(f, 9),
                            FalsePositive = int.TryParse(Field(f, 10), out var fp) ? fp : 0, Notes = Field(f, 11),
                            Severity = Field(f, 12), Username = strUser
                        };
                        log.ListViolationEntry.Add(v);
                        entry = v;
                        break;
                    default:
                        continue;
                }

                entry.EntryTime = f[0];
                entry.PCName = f[2];
                entry.LogonTime = f[3];
                log.ListLogonAndComputerList.Add(new Entry_LogontimeComputerAndEntryTime {EntryTime = f[0], PCName = f[2], LogonTime = f[3]});
                if (!log.ListPCsUsed.Contains(f[2])) log.ListPCsUsed.Add(f[2]);
                if (!log.ListLogonTimes.Contains(f[3])) log.ListLogonTimes.Add(f[3]);
            }

            SetTimeOpen(log.ListWindowsCaptionEntry, w => w.Handle, w => w.OpenClosed, (w, t) => w.TimeOpen = t);
            SetTimeOpen(log.ListAppEntry, a => a.ProcId, a => a.OpenClosed, (a, t) => a.TimeOpen = t);
            return log;
        }

        /// <summary>
        ///     An OPEN entry is open until the next CLOSED entry of the same handle/process in its session.
        /// </summary>
        private static void SetTimeOpen<T>(List<T> entries, Func<T, string> id, Func<T, string> openClosed, Action<T, string> setTimeOpen) where T : Entry
        {
            for (var i = 0; i < entries.Count; i++)
            {
                var open = entries[i];
                if (openClosed(open) != "OPEN") continue;
                var closed = entries.Skip(i + 1).FirstOrDefault(c => openClosed(c) == "CLOSED" && id(c) == id(open) &&
                                                                    c.PCName == open.PCName && c.LogonTime == open.LogonTime);
                if (closed != null && TimeSpan.TryParse(open.EntryTime, out var from) && TimeSpan.TryParse(closed.EntryTime, out var to))
                    setTimeOpen(open, (to - from).ToString());
            }
        }

        private static string Field(string[] f, int i) => i < f.Length ? f[i] : "";

        private static bool IsDate(string s) => DateTime.TryParse(s, out _);

        private static bool TermMatches(string value, string term, bool bExact)
        {
            if (string.IsNullOrEmpty(term)) return true;
            return bExact
                ? string.Equals(value, term, StringComparison.OrdinalIgnoreCase)
                : (value ?? "").StartsWith(term, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        ///     Entry times are HH:mm:ss; the window runs from strStartTime to strEndTime (HH:mm, the end minute included).
        ///     Results without an entry time (users, computers) always pass.
        /// </summary>
        internal static bool InTime(string strEntryTime, string strStartTime, string strEndTime)
        {
            if (!TimeSpan.TryParse(strEntryTime ?? "", out var t)) return true;
            if (!TimeSpan.TryParse(strStartTime ?? "", out var from)) from = TimeSpan.Zero;
            if (!TimeSpan.TryParse(strEndTime ?? "", out var to)) to = new TimeSpan(23, 59, 0);
            return t >= from && t < to.Add(TimeSpan.FromMinutes(1));
        }

        #endregion
    }
}
