/*
 * Holds the records parsed from one log as typed entry classes and runs searches over them. The
 * entry classes share a base carrying logon time, entry time and PC name. LogFile keeps one list
 * per record kind plus a list of logon/computer records, and the caller must assign these lists
 * before any search, since every search method enumerates them directly. SearchEntries sends each
 * query to a per-kind method that matches one text field either by substring or by whole string,
 * ignoring case. That method then filters the hits through IsInWindow and turns each into an
 * Entry_SearchResult stamped with the log's date and short name. User and PC searches instead
 * collapse their hits into distinct logon-time/PC pairs.
 */
using System;
using System.IO;
using System.Collections.Generic;


namespace LogViewerDll
{
    /// <summary>
    /// Every record kind inherits these three text values, and every search result copies LogonTime
    /// and PCName from here; EntryTime is passed unparsed to the time-window check.
    /// </summary>
    public class Entry
    {
        private string _strLogonTime;
        private string _strEntryTime;
        private string _strPCName;

        public string LogonTime
        {
            get { return _strLogonTime; }
            set { _strLogonTime = value; }
        }
        public string EntryTime
        {
            get { return _strEntryTime; }
            set { _strEntryTime = value; }
        }
        public string PCName
        {
            get { return _strPCName; }
            set { _strPCName = value; }
        }    

    }
    /// <summary>
    /// URL is the field SearchWebsiteEntries compares against the search text and also the caption
    /// it reports.
    /// </summary>
    public class Entry_WebsiteURL : Entry
    {
        private string _strURL;
        private string _strIpAddress;

        public string URL
        {
            get { return _strURL; }
            set { _strURL = value; }
        }
        public string IpAddress
        {
            get { return _strIpAddress; }
            set { _strIpAddress = value; }
        }
    }
    /// <summary>
    /// WindowName is the field matched and shown by SearchWindowCaptionEntries; TimeOpen starts as
    /// an empty string while the other fields start as null.
    /// </summary>
    public class Entry_WindowCaption : Entry
    {
        private string _strTimeOpen = "";
        private string _strWindowName;
        private string _strHandle;
        private string _strOpenClosed;

        public string WindowName
        {

            get { return _strWindowName; }
            set { _strWindowName = value; }

        }
        public string Handle
        {
            get { return _strHandle; }
            set { _strHandle = value; }
        }
        public string OpenClosed
        {
            get { return _strOpenClosed; }
            set { _strOpenClosed = value; }
        }
        public string TimeOpen
        {
            get { return _strTimeOpen; }
            set { _strTimeOpen = value; }
        }
    }

    /// <summary>
    /// PathToExe is the only field SearchApplicationEntries compares and the one it reports as the
    /// caption; TimeOpen starts as an empty string, not null.
    /// </summary>
    public class Entry_Application : Entry
    {
        private string _strPathToExe;
        private string _strProcId;
        private string _strOpenClosed;
        private string _strTimeOpen = "";

        public string PathToExe
        {

            get { return _strPathToExe; }
            set { _strPathToExe = value; }

        }

        public string ProcId
        {

            get { return _strProcId; }
            set { _strProcId = value; }

        }

        public string OpenClosed
        {

            get { return _strOpenClosed; }
            set { _strOpenClosed = value; }

        }

        public string TimeOpen
        {
            get { return _strTimeOpen; }
            set { _strTimeOpen = value; }
        }
    }

    /// <summary>
    /// SearchPrintedDocEntries matches on either Title or PrinterName and builds its caption from
    /// Title, PrinterName and the inherited PCName; Username starts as an empty string.
    /// </summary>
    public class Entry_PrintedDocument : Entry
    {
        private string _strTitle;
        private string _strPrinterName;
        private string _strColourMono;
        private string _strCopies;
        private string _strPages;
        private string _Username = "";

        public string Username
        {
            get { return _Username; }
            set { _Username = value; }
        }
        public string Title
        {
            get { return _strTitle; }
            set { _strTitle = value; }
        }
        public string PrinterName
        {
            get { return _strPrinterName; }
            set { _strPrinterName = value; }
        }
        public string ColourMono
        {
            get { return _strColourMono; }
            set { _strColourMono = value; }
        }
        public string Copies
        {
            get { return _strCopies; }
            set { _strCopies = value; }
        }
        public string Pages
        {
            get { return _strPages; }
            set { _strPages = value; }
        }
    }

    /// <summary>
    /// FileName is the field SearchDeletedFileEntries matches and reports.
    /// </summary>
    public class Entry_DeletedFile : Entry
    {
        private string _strFileName;

        public string FileName
        {
            get { return _strFileName; }
            set { _strFileName = value; }
        }
    }

    /// <summary>
    /// No SearchOption case routes to violation records, but GetAllEntries includes them, so
    /// SearchPCs can still match a violation by its PC name.
    /// </summary>
    public class Entry_Violation : Entry
    {
        private Enums.ViolationType _SubType;
        private string _strReason;
        private string _strScreenShot;
        private string _strUsername;
        private string _strNotes;
        private int _iFalsePositive;
        private string _strRecordingLocation;
        private string _strAlertConsoles;
        private string _strEmailUsers;
        private string _Severity;

        public Enums.ViolationType SubType
        {

            get { return _SubType; }
            set { _SubType = value; }

        }
        public string RecordingLocation
        {
            get { return _strRecordingLocation; }
            set { _strRecordingLocation = value; }
        }
        public string Severity
        {
            get { return _Severity; }
            set { _Severity = value; }
        }
        public string AlertConsoles
        {
            get { return _strAlertConsoles; }
            set { _strAlertConsoles = value; }
        }
        public string EmailUsers
        {
            get { return _strEmailUsers; }
            set { _strEmailUsers = value; }
        }
        public string Reason
        {
            get { return _strReason; }
            set { _strReason = value; }
        }
        public string ScreenShot
        {
            get { return _strScreenShot; }
            set { _strScreenShot = value; }
        }
        public string Username
        {
            get { return _strUsername; }
            set { _strUsername = value; }
        }
        public string Notes
        {
            get { return _strNotes; }
            set { _strNotes = value; }
        }
        public int FalsePositive
        {
            get { return _iFalsePositive; }
            set { _iFalsePositive = value; }
        }
    }

    /// <summary>
    /// One logon session seen on one PC; SearchUsers builds these as working tallies while it
    /// groups the logon records.
    /// </summary>
    public class Entry_LogontimeComputerAndEntryTime : Entry
    {
        /// <summary>
        /// Number of in-window logon records grouped into this session by SearchUsers; the tally is
        /// not copied into the returned results.
        /// </summary>
        public int Count;
    }

    /// <summary>
    /// Uniform row returned by every search: Date and User come from the LogFile, not the entry,
    /// and user and PC searches leave EntryTime and Caption unset.
    /// </summary>
    public class Entry_SearchResult : Entry
    {
        private string _strCaption;
        private string _strDate;
        private string _strUser;

        public string Caption
        {
            get { return _strCaption; }
            set { _strCaption = value; }
        }

        public string Date
        {
            get { return _strDate; }
            set { _strDate = value; }
        }

        public string User
        {
            get { return _strUser; }
            set { _strUser = value; }
        }

    }

    public class Enums
    {
        public Enums()
        {
        }

        /// <summary>
        /// Members take the default values 0 to 6 in the order listed, so NONE is 6 rather than 0.
        /// </summary>
        public enum LogEntryType
        {
            WINDOWSCAPTIONS,
            APPLICATIONS,
            URLS,
            PRINTEDDOCS,
            DELETEDFILES,
            VIOLATIONS,
            NONE
        };
        /// <summary>
        /// Values are powers of two, but SearchEntries compares the whole value against single
        /// cases, so a combination such as APPLICATIONS|URLS (2|4 = 6) matches no case and returns
        /// an empty list; LONGESTAPP, LONGESTWINCAP and VIOLATIONS also have no case there.
        /// </summary>
        public enum SearchOption
        {
            NONE = 0,
            WINDOWSCAPTIONS = 1,
            APPLICATIONS = 2,
            URLS = 4,
            PRINTEDDOCS = 8,
            DELETEDFILES = 16,
            USERS = 32,
            COMPUTERSESSIONS = 64,
            LONGESTAPP = 128,
            LONGESTWINCAP = 256,
            VIOLATIONS = 512,
            // The names the log viewer's search, highlight and report forms use
            Caption = WINDOWSCAPTIONS, WindowCaptions = WINDOWSCAPTIONS, WindowCount = WINDOWSCAPTIONS,
            /// <summary>
            /// Each alias carries its target's number, so a switch case on APPLICATIONS is also
            /// taken for Application, ApplicationsRun and MostUsedSoftware.
            /// </summary>
            Application = APPLICATIONS, ApplicationsRun = APPLICATIONS, MostUsedSoftware = APPLICATIONS,
            Website = URLS, Websites = URLS, MostVisitedWebsites = URLS,
            Printed = PRINTEDDOCS, PrintedDocuments = PRINTEDDOCS, DeletedFile = DELETEDFILES,
            User = USERS, UserLogons = USERS, PC = COMPUTERSESSIONS, PCLogons = COMPUTERSESSIONS,
            ActiveWindows = LONGESTWINCAP
        };
        /// <summary>
        /// The per-kind search methods handle only CONTAINS and MATCH; under NONE or StartsWith no
        /// entry sets its match flag, so those methods return nothing, while SearchUsers skips its
        /// name filter and returns every in-window session.
        /// </summary>
        public enum SearchType
        {
            NONE,
            CONTAINS,
            MATCH,
            StartsWith,
            /// <summary>
            /// Shares MATCH's value 2, so it takes the MATCH branch, whose String.Compare call
            /// passes true and therefore ignores case.
            /// </summary>
            ExactIncludingCase = MATCH
        };
        public enum ViolationType
        {
            Website,
            WrittenWord,
            Application,
            WindowCaption,
            WebsiteContent
        }
    }

    /// <summary>
    /// One log file's contents together with its identity (path, date, names); the search methods
    /// read only the date, the short name and the entry lists.
    /// </summary>
    public class LogFile
    {
        private string _strFullPath;
        /// <summary>
        /// Log date as text: IsInWindow parses it with DateTime.TryParse for the date range, and
        /// every search result carries it verbatim as Date.
        /// </summary>
        private string _date;
        /// <summary>
        /// Treated as the log's user: SearchUsers compares it with the query and every result
        /// reports it as User.
        /// </summary>
        private string _strShortName;
        private string _strLongName;

        private List<string> _listPCsUsed;
        private List<string> _listLogonTimes;

        /// <summary>
        /// Each entry list stays null until assigned, and a foreach over a null list throws
        /// NullReferenceException, so all six lists plus the logon list must be set before
        /// searching.
        /// </summary>
        private List<Entry_Application> _listAppEntry;
        private List<Entry_DeletedFile> _listDeletedFileEntry;
        private List<Entry_PrintedDocument> _listPrintedDocEntry;
        private List<Entry_WebsiteURL> _listURLEntry;
        private List<Entry_WindowCaption> _listWindowsCaptionEntry;
        private List<Entry_Violation> _listViolationEntry;
        /// <summary>
        /// Read only by SearchUsers, which groups these records into sessions; GetAllEntries leaves
        /// them out.
        /// </summary>
        private List<Entry_LogontimeComputerAndEntryTime> _listLogonAndComputerEntry;

        public string FullPath
        {

            get { return _strFullPath; }
            set { _strFullPath = value; }

        }

        public string Date
        {

            get { return _date; }
            set { _date = value; }

        }
        

        public string LongName
        {

            get { return _strLongName; }
            set { _strLongName = value; }

        }

        public string ShortName
        {

            get { return _strShortName; }
            set { _strShortName = value; }

        }

        public List<string> ListPCsUsed
        {
            get { return _listPCsUsed; }
            set { _listPCsUsed = value; }
        }

        public List<string> ListLogonTimes
        {
            get { return _listLogonTimes; }
            set { _listLogonTimes = value; }
        }

        public List<Entry_Application> ListAppEntry
        {

            get { return _listAppEntry; }
            set { _listAppEntry = value; }

        }

        public List<Entry_DeletedFile> ListDeletedFileEntry
        {

            get { return _listDeletedFileEntry; }
            set { _listDeletedFileEntry = value; }

        }

        public List<Entry_PrintedDocument> ListPrintedDocEntry
        {

            get { return _listPrintedDocEntry; }
            set { _listPrintedDocEntry = value; }

        }

        public List<Entry_WebsiteURL> ListURLEntry
        {

            get { return _listURLEntry; }
            set { _listURLEntry = value; }

        }

        public List<Entry_WindowCaption> ListWindowsCaptionEntry
        {

            get { return _listWindowsCaptionEntry; }
            set { _listWindowsCaptionEntry = value; }

        }

        public List<Entry_Violation> ListViolationEntry
        {

            get { return _listViolationEntry; }
            set { _listViolationEntry = value; }

        }
        public List<Entry_LogontimeComputerAndEntryTime> ListLogonAndComputerList
        {
            get { return _listLogonAndComputerEntry; }
            set { _listLogonAndComputerEntry = value; }
        }

        

        /// <summary>
        /// Builds a new flat list holding the same entry objects in a fixed order: applications,
        /// deleted files, printed documents, URLs, window captions, then violations. SearchPCs
        /// relies on this order when it picks which entry first reports each session. Adding to or
        /// removing from the returned list does not change the LogFile's own lists.
        /// </summary>
        public List<Entry> GetAllEntries()
        {
            List<Entry> listAll = new List<Entry>();
            foreach (Entry entry in _listAppEntry)
            {
                listAll.Add(entry);
            }
            foreach (Entry entry in _listDeletedFileEntry)
            {
                listAll.Add(entry);
            }
            foreach (Entry entry in _listPrintedDocEntry)
            {
                listAll.Add(entry);
            }
            foreach (Entry entry in _listURLEntry)
            {
                listAll.Add(entry);
            }
            foreach (Entry entry in _listWindowsCaptionEntry)
            {
                listAll.Add(entry);
            }
            foreach (Entry entry in _listViolationEntry)
            {
                listAll.Add(entry);
            }
            return listAll;
        }

        /// <summary>
        /// Runs exactly one per-kind search chosen by eWhere and returns its results, or an empty
        /// list when eWhere is NONE, a flag combination or an option without a case.
        /// </summary>
        public List<Entry_SearchResult> SearchEntries(
            string strWhat, 
            Enums.SearchOption eWhere,
            string strStartDate,
            string strEndDate, 
            string strStartTime, 
            string strEndTime,
            Enums.SearchType searchType)
        {

            List<Entry_SearchResult> listResults = new List<Entry_SearchResult>();

            switch (eWhere)
            {
                case Enums.SearchOption.APPLICATIONS:
                    listResults.AddRange(SearchApplicationEntries(strWhat, strStartDate, strEndDate, strStartTime, strEndTime, searchType));
                break;
                case Enums.SearchOption.WINDOWSCAPTIONS:
                    listResults.AddRange(SearchWindowCaptionEntries(strWhat, strStartDate, strEndDate, strStartTime, strEndTime, searchType));
                break;
                case Enums.SearchOption.URLS:
                    listResults.AddRange(SearchWebsiteEntries(strWhat, strStartDate, strEndDate, strStartTime, strEndTime, searchType));
                break;
                case Enums.SearchOption.DELETEDFILES:
                    listResults.AddRange(SearchDeletedFileEntries(strWhat, strStartDate, strEndDate, strStartTime, strEndTime, searchType));
                break;
                case Enums.SearchOption.PRINTEDDOCS:
                    listResults.AddRange(SearchPrintedDocEntries(strWhat, strStartDate, strEndDate, strStartTime, strEndTime, searchType));
                break;
                case Enums.SearchOption.USERS:
                    listResults.AddRange(SearchUsers(strWhat, strStartDate, strEndDate, strStartTime, strEndTime, searchType));
                break;
                case Enums.SearchOption.COMPUTERSESSIONS:
                    listResults.AddRange(SearchPCs(strWhat, strStartDate, strEndDate, strStartTime, strEndTime, searchType));
                break;
            }
            return listResults;
        }

        /// <summary>
        /// Shared pattern for the five per-kind searches: decide a text match by searchType, then
        /// require the entry's time to fall in the window, then turn each surviving entry into a
        /// result row.
        /// </summary>
        private List<Entry_SearchResult> SearchApplicationEntries(
            string strWhat, 
            string strStartDate,
                string strEndDate, 
                string strStartTime, 
                string strEndTime,
            Enums.SearchType searchType)
        {
            List<Entry_SearchResult> listResults = new List<Entry_SearchResult>();

            foreach (Entry_Application entry in _listAppEntry)
            {
                bool bAdd = false;

                // CONTAINS uses ordinal case-insensitive IndexOf, so an empty search text matches
                // every entry because IndexOf returns 0; MATCH uses String.Compare with ignoreCase
                // true, so "C:\App.EXE" equals "c:\app.exe". A null PathToExe throws on the
                // CONTAINS path.
                switch (searchType)
                {
                    case Enums.SearchType.CONTAINS:
                        if (entry.PathToExe.IndexOf(strWhat, StringComparison.OrdinalIgnoreCase) > -1)
                        {
                            bAdd = true;
                        }
                    break;
                    case Enums.SearchType.MATCH:
                        if (String.Compare(entry.PathToExe, strWhat, true) == 0)
                        {
                            bAdd = true;
                        }
                    break;
                }
                // Because of the && short-circuit, IsInWindow and its date parsing run only for
                // entries that already matched the text.
                if (bAdd == true && IsInWindow(entry.EntryTime, strStartDate, strEndDate, strStartTime, strEndTime))
                {
                    // Date and User come from the LogFile; the remaining values are copied from
                    // the matched entry, with the executable path as the caption.
                    Entry_SearchResult result = new Entry_SearchResult();
                    result.Date = _date;
                    result.User = _strShortName;
                    result.EntryTime = entry.EntryTime;
                    result.LogonTime = entry.LogonTime;
                    result.PCName = entry.PCName;
                    result.Caption = entry.PathToExe;
                    listResults.Add(result);
                }
            }
            return listResults;
        }

        /// <summary>
        /// Same flow as SearchApplicationEntries, with the window name as both the matched field
        /// and the caption.
        /// </summary>
        private List<Entry_SearchResult> SearchWindowCaptionEntries(string strWhat, 
            string strStartDate,
                string strEndDate, 
                string strStartTime, 
                string strEndTime,
            Enums.SearchType searchType)
        {
            List<Entry_SearchResult> listResults = new List<Entry_SearchResult>();

            foreach (Entry_WindowCaption entry in _listWindowsCaptionEntry)
            {
                bool bAdd = false;

                switch (searchType)
                {
                    case Enums.SearchType.CONTAINS:
                        if (entry.WindowName.IndexOf(strWhat, StringComparison.OrdinalIgnoreCase) > -1)
                        {
                            bAdd = true;
                        }
                    break;
                    case Enums.SearchType.MATCH:
                        if (String.Compare(entry.WindowName, strWhat, true) == 0)
                        {
                            bAdd = true;
                        }
                    break;
                }
                if (bAdd == true && IsInWindow(entry.EntryTime, strStartDate, strEndDate, strStartTime, strEndTime))
                {
                    Entry_SearchResult result = new Entry_SearchResult();
                    result.Date = _date;
                    result.User = _strShortName;
                    result.EntryTime = entry.EntryTime;
                    result.LogonTime = entry.LogonTime;
                    result.PCName = entry.PCName;
                    result.Caption = entry.WindowName;
                    listResults.Add(result);
                }
            }
            return listResults;
        }

        /// <summary>
        /// Same flow as SearchApplicationEntries, applied to URL records.
        /// </summary>
        private List<Entry_SearchResult> SearchWebsiteEntries(string strWhat, 
            string strStartDate,
                string strEndDate, 
                string strStartTime, 
                string strEndTime,
            Enums.SearchType searchType)
        {
            List<Entry_SearchResult> listResults = new List<Entry_SearchResult>();

            foreach (Entry_WebsiteURL entry in _listURLEntry)
            {
                bool bAdd = false;

                switch (searchType)
                {
                    case Enums.SearchType.CONTAINS:
                        if (entry.URL.IndexOf(strWhat, StringComparison.OrdinalIgnoreCase) > -1)
                        {
                            bAdd = true;
                        }
                    break;
                    case Enums.SearchType.MATCH:
                        if (String.Compare(entry.URL, strWhat, true) == 0)
                        {
                            bAdd = true;
                        }
                    break;
                }
                if (bAdd == true && IsInWindow(entry.EntryTime, strStartDate, strEndDate, strStartTime, strEndTime))
                {
                    Entry_SearchResult result = new Entry_SearchResult();
                    result.Date = _date;
                    result.User = _strShortName;
                    result.EntryTime = entry.EntryTime;
                    result.LogonTime = entry.LogonTime;
                    result.PCName = entry.PCName;
                    result.Caption = entry.URL;
                    listResults.Add(result);
                }
            }
            return listResults;
        }

        /// <summary>
        /// Same flow as SearchApplicationEntries, with FileName as the compared and reported field.
        /// </summary>
        private List<Entry_SearchResult> SearchDeletedFileEntries(string strWhat, 
            string strStartDate,
                string strEndDate, 
                string strStartTime, 
                string strEndTime,
            Enums.SearchType searchType)
        {
            List<Entry_SearchResult> listResults = new List<Entry_SearchResult>();

            foreach (Entry_DeletedFile entry in _listDeletedFileEntry)
            {
                bool bAdd = false;

                switch (searchType)
                {
                    case Enums.SearchType.CONTAINS:
                        if (entry.FileName.IndexOf(strWhat, StringComparison.OrdinalIgnoreCase) > -1)
                        {
                            bAdd = true;
                        }
                        break;
                    case Enums.SearchType.MATCH:
                        if (String.Compare(entry.FileName, strWhat, true) == 0)
                        {
                            bAdd = true;
                        }
                        break;
                }
                if (bAdd == true && IsInWindow(entry.EntryTime, strStartDate, strEndDate, strStartTime, strEndTime))
                {
                    Entry_SearchResult result = new Entry_SearchResult();
                    result.Date = _date;
                    result.User = _strShortName;
                    result.EntryTime = entry.EntryTime;
                    result.LogonTime = entry.LogonTime;
                    result.PCName = entry.PCName;
                    result.Caption = entry.FileName;
                    listResults.Add(result);
                }
            }
            return listResults;
        }

        /// <summary>
        /// A document is a hit if either its title or its printer name matches, and a second
        /// matching field does not add a second result.
        /// </summary>
        private List<Entry_SearchResult> SearchPrintedDocEntries(string strWhat, 
            string strStartDate,
                string strEndDate, 
                string strStartTime, 
                string strEndTime,
            Enums.SearchType searchType)
        {
            List<Entry_SearchResult> listResults = new List<Entry_SearchResult>();

            foreach (Entry_PrintedDocument entry in _listPrintedDocEntry)
            {
                bool bAdd = false;

                switch (searchType)
                {
                    case Enums.SearchType.CONTAINS:
                        if (entry.Title.IndexOf(strWhat, StringComparison.OrdinalIgnoreCase) > -1)
                        {
                            bAdd = true;
                        }
                        // The second test can only set bAdd, never clear it, so a title hit
                        // survives a printer-name miss.
                        if (entry.PrinterName.IndexOf(strWhat, StringComparison.OrdinalIgnoreCase) > -1)
                        {
                            bAdd = true;
                        }
                        break;

                    case Enums.SearchType.MATCH:
                        if (String.Compare(entry.Title, strWhat, true) == 0)
                        {
                            bAdd = true;
                        }
                        if (String.Compare(entry.PrinterName, strWhat, true) == 0)
                        {
                            bAdd = true;
                        }
                        break;
                }
                if (bAdd == true && IsInWindow(entry.EntryTime, strStartDate, strEndDate, strStartTime, strEndTime))
                {
                    Entry_SearchResult result = new Entry_SearchResult();
                    result.Date = _date;
                    result.User = _strShortName;
                    result.EntryTime = entry.EntryTime;
                    result.LogonTime = entry.LogonTime;
                    result.PCName = entry.PCName;
                    // Example: Title "Report", PrinterName "Office1" and PCName "PC7" give the
                    // caption "Report to Office1 from PC7".
                    result.Caption = entry.Title + " to " + entry.PrinterName + " from " + entry.PCName;
                    listResults.Add(result);
                }
            }
            return listResults;
        }

        /// <summary>
        /// The whole log counts as one user's, so the name test runs once against _strShortName: a
        /// miss returns an empty list at once, and a hit returns every in-window logon session of
        /// this log.
        /// </summary>
        private List<Entry_SearchResult> SearchUsers(string strWho,
            string strStartDate,
            string strEndDate,
            string strStartTime,
            string strEndTime,
            Enums.SearchType searchType)
        {
            List<Entry_SearchResult> listResults = new List<Entry_SearchResult>();

            switch (searchType)
            {
                case Enums.SearchType.CONTAINS:
                    if (_strShortName.IndexOf(strWho, StringComparison.OrdinalIgnoreCase) == -1)
                    {
                        return listResults;
                    }
                break;
                case Enums.SearchType.MATCH:
                    if (String.Compare(_strShortName, strWho, true) != 0)
                    {
                        return listResults;
                    }
                break;

            }       

            // Just return unique users and the times
            // which can be found in listLoginAndComputerEntry
            List<Entry_LogontimeComputerAndEntryTime> listLogonSessions = new List<Entry_LogontimeComputerAndEntryTime>();
            // Each logon record is tested against the window on its own EntryTime before grouping,
            // so sessions with no in-window records never appear.
            foreach (Entry_LogontimeComputerAndEntryTime logonAndComputer in _listLogonAndComputerEntry)
            {
                if (IsInWindow(logonAndComputer.EntryTime, strStartDate, strEndDate, strStartTime, strEndTime) == false)
                {
                    continue;
                }
                bool bAddNew = true;
                // Groups by exact, case-sensitive equality of PCName and LogonTime with a linear
                // scan. Example: three records for PC1 at one logon time and one for PC2 yield two
                // sessions, with counts 3 and 1.
                foreach (Entry_LogontimeComputerAndEntryTime pc in listLogonSessions)
                {
                    if (pc.PCName == logonAndComputer.PCName &&
                        pc.LogonTime == logonAndComputer.LogonTime)
                    {
                        pc.Count = pc.Count + 1;
                        bAddNew = false;
                        break;
                    }
                }
                if (bAddNew == true)
                {
                    Entry_LogontimeComputerAndEntryTime session = new Entry_LogontimeComputerAndEntryTime();
                    session.LogonTime = logonAndComputer.LogonTime;
                    session.PCName = logonAndComputer.PCName;
                    session.Count = 1;
                    listLogonSessions.Add(session);
                }
            }

            // Return results
            if (listLogonSessions.Count > 0)
            {
                // Emits one row per session in the order the sessions were first seen; Count and
                // EntryTime are not carried into the row.
                foreach (Entry_LogontimeComputerAndEntryTime pc in listLogonSessions)
                {
                    Entry_SearchResult result = new Entry_SearchResult();
                    result.Date = _date;
                    result.User = _strShortName;
                    result.LogonTime = pc.LogonTime;
                    result.PCName = pc.PCName;
                    listResults.Add(result);
                }
            }

            return listResults;
        }

        /// <summary>
        /// Matches PC names across every record kind, violations included, and reports each
        /// distinct logon-time/PC pair once. The date, user and pair of the row come from the first
        /// matching in-window entry in GetAllEntries order.
        /// </summary>
        private List<Entry_SearchResult> SearchPCs(string strWhich,
            string strStartDate,
            string strEndDate,
            string strStartTime,
            string strEndTime,
            Enums.SearchType searchType)
        {
            List<Entry_SearchResult> listResults = new List<Entry_SearchResult>();

            foreach (Entry entry in GetAllEntries())
            {
                bool bAdd = false;

                switch (searchType)
                {
                    case Enums.SearchType.CONTAINS:
                        // As in the other searches, CONTAINS is ordinal case-insensitive, so an
                        // empty strWhich matches every entry that has a PC name, and a null PCName
                        // throws.
                        if (entry.PCName.IndexOf(strWhich, StringComparison.OrdinalIgnoreCase) > -1)
                        {
                            bAdd = true;
                        }
                        break;
                    case Enums.SearchType.MATCH:
                        if (String.Compare(entry.PCName, strWhich, true) == 0)
                        {
                            bAdd = true;
                        }
                        break;
                }
                if (bAdd == true && IsInWindow(entry.EntryTime, strStartDate, strEndDate, strStartTime, strEndTime))
                {
                    bool bPcAlreadyListed = false;
                    // The scan does not stop at the first duplicate, but the outcome is the same:
                    // any earlier row with an equal (case-sensitive) LogonTime and PCName
                    // suppresses the new one.
                    foreach (Entry_SearchResult sr in listResults)
                    {
                        if (sr.LogonTime == entry.LogonTime && sr.PCName == entry.PCName)
                        {
                            bPcAlreadyListed = true;
                        }
                    }

                    if (bPcAlreadyListed == false)
                    {
                        Entry_SearchResult result = new Entry_SearchResult();
                        result.Date = _date;
                        result.User = _strShortName;
                        result.LogonTime = entry.LogonTime;
                        result.PCName = entry.PCName;
                        listResults.Add(result);
                    }
                }
            }
            return listResults;
        }

        // The log's date must lie from strStartDate to strEndDate, the entry's time (HH:mm:ss) from
        // strStartTime to strEndTime (HH:mm, the end minute included); a value that is not a date or time limits nothing.
        private bool IsInWindow(string strEntryTime, string strStartDate, string strEndDate, string strStartTime, string strEndTime)
        {
            DateTime date, dtStart, dtEnd;
            // If _date does not parse, the date range is skipped entirely. Otherwise the start and
            // end bounds are checked independently, and an unparsable bound imposes no limit.
            // Date-only strings parse to midnight, so a log dated on strEndDate itself equals
            // dtEnd and passes, while one dated a day later returns false.
            if (DateTime.TryParse(_date, out date) && ((DateTime.TryParse(strStartDate, out dtStart) && date < dtStart) || (DateTime.TryParse(strEndDate, out dtEnd) && date > dtEnd)))
            {
                return false;
            }
            // The time-of-day rule belongs entirely to LogManager_Server.InTime; this method
            // returns its answer unchanged.
            return LogManager_Server.InTime(strEntryTime, strStartTime, strEndTime);
        }
    }
}
