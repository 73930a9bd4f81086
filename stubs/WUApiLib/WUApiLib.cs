// Stand-in for WUApiLib, the COM interop library of the Windows Update Agent (wuapi.dll). Only the members
// 051_WuaChecker calls. The agent's catalogue of updates is read from the XML file named by the environment
// variable WUA_DATA_FILE (no file: no updates); Search evaluates its criteria against it. File format:
//   <WindowsUpdate resultCode="orcSucceeded">                       (any OperationResultCode name; default orcSucceeded)
//     <Warning>text</Warning>                                        (search warnings, reported with orcSucceededWithErrors)
//     <Update id="GUID" revision="201" installed="true">
//       <Bundled id="GUID" revision="1" />
//       <Superseded id="GUID" />
//     </Update>
//   </WindowsUpdate>
// Criteria: "Property=value" conditions joined by "and", groups joined by "or"; properties IsInstalled, UpdateID,
// RevisionNumber. Anything else fails like the agent does (COMException WU_E_INVALID_CRITERIA).
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace WUApiLib
{
    public enum OperationResultCode
    {
        orcNotStarted = 0,
        orcInProgress = 1,
        orcSucceeded = 2,
        orcSucceededWithErrors = 3,
        orcFailed = 4,
        orcAborted = 5
    }

    public interface IUpdateIdentity
    {
        string UpdateID { get; }
        int RevisionNumber { get; }
    }

    public interface IUpdate
    {
        bool IsInstalled { get; }
        IUpdateIdentity Identity { get; }
        IUpdateCollection BundledUpdates { get; }
        StringCollection SupersededUpdateIDs { get; }
    }

    public interface IUpdateCollection : IEnumerable
    {
        int Count { get; }
        IUpdate this[int index] { get; }
    }

    public interface StringCollection : IEnumerable
    {
        int Count { get; }
        string this[int index] { get; }
    }

    public interface IUpdateException
    {
        string Message { get; }
    }

    public interface IUpdateExceptionCollection : IEnumerable
    {
        int Count { get; }
    }

    public interface ISearchResult
    {
        OperationResultCode ResultCode { get; }
        IUpdateCollection Updates { get; }
        IUpdateExceptionCollection Warnings { get; }
    }

    public interface IUpdateSearcher
    {
        bool IncludePotentiallySupersededUpdates { get; set; }
        string ClientApplicationID { get; set; }
        ISearchResult Search(string criteria);
    }

    public class UpdateSessionClass
    {
        public virtual IUpdateSearcher CreateUpdateSearcher()
        {
            return new UpdateSearcher();
        }
    }

    internal class ListCollection<T> : IUpdateCollection, StringCollection, IUpdateExceptionCollection
    {
        internal readonly List<T> Items;

        internal ListCollection(IEnumerable<T> items)
        {
            Items = items.ToList();
        }

        public int Count
        {
            get { return Items.Count; }
        }

        IUpdate IUpdateCollection.this[int index]
        {
            get { return (IUpdate)Items[index]; }
        }

        string StringCollection.this[int index]
        {
            get { return (string)(object)Items[index]; }
        }

        public IEnumerator GetEnumerator()
        {
            return Items.GetEnumerator();
        }
    }

    internal class Update : IUpdate, IUpdateIdentity
    {
        public bool IsInstalled { get; set; }
        public string UpdateID { get; set; }
        public int RevisionNumber { get; set; }
        public IUpdateIdentity Identity { get { return this; } }
        public IUpdateCollection BundledUpdates { get; set; }
        public StringCollection SupersededUpdateIDs { get; set; }

        internal static Update From(XElement e)
        {
            return new Update
            {
                UpdateID = (string)e.Attribute("id"),
                RevisionNumber = (int?)e.Attribute("revision") ?? 0,
                IsInstalled = (bool?)e.Attribute("installed") ?? false,
                BundledUpdates = new ListCollection<IUpdate>(e.Elements("Bundled").Select(From)),
                SupersededUpdateIDs = new ListCollection<string>(e.Elements("Superseded").Select(s => (string)s.Attribute("id")))
            };
        }
    }

    internal class UpdateException : IUpdateException
    {
        public string Message { get; set; }
    }

    internal class SearchResult : ISearchResult
    {
        public OperationResultCode ResultCode { get; set; }
        public IUpdateCollection Updates { get; set; }
        public IUpdateExceptionCollection Warnings { get; set; }
    }

    internal class UpdateSearcher : IUpdateSearcher
    {
        private const int WU_E_INVALID_CRITERIA = unchecked((int)0x80240032);

        public bool IncludePotentiallySupersededUpdates { get; set; }
        public string ClientApplicationID { get; set; }

        public ISearchResult Search(string criteria)
        {
            List<List<KeyValuePair<string, string>>> groups = Parse(criteria);
            string file = Environment.GetEnvironmentVariable("WUA_DATA_FILE");
            XElement root = string.IsNullOrEmpty(file) || !File.Exists(file) ? new XElement("WindowsUpdate") : XDocument.Load(file).Root;
            List<Update> updates = root.Elements("Update").Select(Update.From)
                .Where(u => groups.Any(g => g.All(c => Matches(u, c)))).ToList();
            return new SearchResult
            {
                ResultCode = (OperationResultCode)Enum.Parse(typeof(OperationResultCode), (string)root.Attribute("resultCode") ?? "orcSucceeded"),
                Updates = new ListCollection<IUpdate>(updates),
                Warnings = new ListCollection<IUpdateException>(root.Elements("Warning").Select(w => new UpdateException { Message = w.Value }))
            };
        }

        private static List<List<KeyValuePair<string, string>>> Parse(string criteria)
        {
            string[] orGroups = System.Text.RegularExpressions.Regex.Split(criteria ?? "", @"\s+or\s+", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            return orGroups.Select(g => System.Text.RegularExpressions.Regex.Split(g.Trim().Trim('(', ')'), @"\s+and\s+", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                .Select(c =>
                {
                    string[] parts = c.Split('=');
                    string name = parts[0].Trim();
                    if (parts.Length != 2 || !new[] { "IsInstalled", "UpdateID", "RevisionNumber" }.Contains(name, StringComparer.OrdinalIgnoreCase))
                        throw new COMException("Invalid search criteria: " + c, WU_E_INVALID_CRITERIA);
                    return new KeyValuePair<string, string>(name, parts[1].Trim().Trim('\''));
                }).ToList()).ToList();
        }

        private static bool Matches(Update update, KeyValuePair<string, string> condition)
        {
            switch (condition.Key.ToLowerInvariant())
            {
                case "isinstalled": return (update.IsInstalled ? "1" : "0") == condition.Value;
                case "updateid": return string.Equals(update.UpdateID, condition.Value, StringComparison.OrdinalIgnoreCase);
                default: return update.RevisionNumber.ToString() == condition.Value;
            }
        }
    }
}
