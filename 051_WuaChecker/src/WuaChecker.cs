/*
 * Queries the Windows Update Agent for every update it knows about, installed or not, and writes
 * the outcome as XML to the file named by the --OutFilePath argument. Main reads the arguments
 * first, then GetUpdates builds one MissPatchOpWuaResponse that every step shares. Searcher setup,
 * the search and the walk over the results all append log entries and error messages to that
 * response instead of throwing. A failed step returns null, later steps are skipped, and the
 * response is still saved, so the log reaches the file even when the search fails. Only exceptions
 * that escape this flow, such as those from writing the file, reach Main's handler.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Xml;
using System.Xml.Serialization;
using WuaChecker.Xml;
using WUApiLib;

namespace WuaChecker
{
    internal class WuaChecker
    {
        /// <summary>
        /// Argument prefix matched by ProcessArgs; the value follows an equals sign.
        /// </summary>
        private const string OutFilePath = "--OutFilePath";
        /// <summary>
        /// WUA search criteria whose two clauses together match both installed and not installed
        /// updates, so the search is not filtered by install state.
        /// </summary>
        private const string SynoMexSearchCriteria = "IsInstalled=0 or IsInstalled=1";
        /// <summary>
        /// Set by ProcessArgs before GetUpdates reads it; stays null if no matching argument was
        /// given.
        /// </summary>
        private static string _outputFilePath;

        private static void Main(string[] args)
        {
            // Any exception escaping these steps, for example from saving to a null or invalid
            // path, is only printed, first its message and then its full details.
            try
            {
                ProcessArgs(args);
                GetUpdates();
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                Console.Write(e);
            }
        }

        /// <summary>
        /// Turns a WUA search result into the response's update list. A null result or a failed
        /// result code leaves WuaResponseResult and the update list unset, so they are left out of
        /// the XML.
        /// </summary>
        private static void ProcessSearchResult(ISearchResult searchResult, MissPatchOpWuaResponse result)
        {
            if (searchResult == null)
            {
                AddLogEntry(result, "Search result = null");
                return;
            }

            // Warnings are read only for partial success; each one goes both to the log and to the
            // error messages, and the updates are still read below.
            if (searchResult.ResultCode == OperationResultCode.orcSucceededWithErrors)
            {
                foreach (IUpdateException warning in searchResult.Warnings)
                {
                    AddLogEntry(result, string.Format("Update searcher warning message: {0}", warning.Message));
                    AddErrorsMessage(result, warning.Message);
                }
            }

            if (searchResult.ResultCode == OperationResultCode.orcSucceeded ||
                searchResult.ResultCode == OperationResultCode.orcSucceededWithErrors)
            {
                AddLogEntry(result, string.Format("Updates found: {0}", searchResult.Updates.Count));

                // Set only here, so its presence in the output marks a search that succeeded at
                // least partly.
                result.WuaResponseResult = new WuaResponseResult{ value = true };
                result.lansswuaclientresponse = new EvletroWuaClientResponse {Updates = new List<Update>()};

                foreach (IUpdate update in searchResult.Updates)
                {
                    // A failure while reading one update drops just that update and the loop goes
                    // on; the entry is added to the list only as the last step, so no half-filled
                    // entry is kept.
                    try
                    {
                        AddLogEntry(result, string.Format("Update IsInstalled: {0}, UpdateID: {1}, RevisionNumber: {2}", update.IsInstalled, update.Identity.UpdateID, update.Identity.RevisionNumber));
                        // IsInstalled is stored as 1 or 0 rather than as a bool.
                        var xmlUpdate = new Update {IsInstalled = update.IsInstalled ? 1 : 0, UpdateID = update.Identity.UpdateID, RevisionNumber = update.Identity.RevisionNumber};

                        // These lists stay null when there is nothing to add, so updates without
                        // bundled or superseded entries get no element for them.
                        if (update.BundledUpdates != null && update.BundledUpdates.Count > 0)
                        {
                            AddLogEntry(result, string.Format("Bundled updates count: {0}", update.BundledUpdates.Count));
                            xmlUpdate.BundledUpdates = new List<BundledUpdate>();
                            
                            foreach (IUpdate bundledUpdate in update.BundledUpdates)
                            {
                                AddLogEntry(result, string.Format("BundledUpdate UpdateID: {0}, RevisionNumber: {1}", bundledUpdate.Identity.UpdateID, bundledUpdate.Identity.RevisionNumber));
                                var xmlBundledUpdate = new BundledUpdate {UpdateID = bundledUpdate.Identity.UpdateID, RevisionNumber = bundledUpdate.Identity.RevisionNumber};
                                xmlUpdate.BundledUpdates.Add(xmlBundledUpdate);
                            }
                        }

                        if (update.SupersededUpdateIDs != null && update.SupersededUpdateIDs.Count > 0)
                        {
                            AddLogEntry(result, string.Format("Superseded updates IDs count: {0}", update.SupersededUpdateIDs.Count));
                            xmlUpdate.SupersededUpdates = new List<SupersededUpdate>();

                            foreach (string id in update.SupersededUpdateIDs)
                            {
                                AddLogEntry(result, string.Format("Superseded update ID: {0}", id));
                                xmlUpdate.SupersededUpdates.Add(new SupersededUpdate{UpdateID = id});
                            }
                        }

                        result.lansswuaclientresponse.Updates.Add(xmlUpdate);
                    }
                    catch (Exception exception)
                    {
                        HandleException(exception, result);
                    }
                }
            }
        }

        /// <summary>
        /// Runs the search with the fixed criteria. On any exception it records the exception
        /// through HandleException and returns null, which ProcessSearchResult then logs.
        /// </summary>
        private static ISearchResult Search(IUpdateSearcher searcher, MissPatchOpWuaResponse result)
        {
            ISearchResult searchResult;

            try 
            {
                AddLogEntry(result, string.Format("Search criteria: {0}", SynoMexSearchCriteria)); 
                searchResult = searcher.Search(SynoMexSearchCriteria);
                AddLogEntry(result, string.Format("Search result code: {0}", searchResult.ResultCode)); 
            } 
            catch (Exception exception) 
            { 
                HandleException(exception, result); 
                searchResult = null; 
            } 

            return searchResult;
        }

        /// <summary>
        /// Creates the WUA session and searcher. When COM creation or setup throws, it records the
        /// exception and returns null, which makes GetUpdates skip the search.
        /// </summary>
        private static IUpdateSearcher PrepareWuApiSearch(MissPatchOpWuaResponse result)
        {
            IUpdateSearcher searcher;

            try
            {
                AddLogEntry(result, "Creating update session...");
                var session = new UpdateSessionClass();

                AddLogEntry(result, "Creating update searcher...");
                searcher = session.CreateUpdateSearcher();
                
                // Asks WUA to also return updates that may already be superseded, so that their
                // superseded ID lists can be reported.
                searcher.IncludePotentiallySupersededUpdates = true;

                searcher.ClientApplicationID = "SynoMex";
                
                AddLogEntry(result, string.Format("Setting up update searcher: IncludePotentiallySupersededUpdates = {0}, ClientApplicationID = {1}", searcher.IncludePotentiallySupersededUpdates, searcher.ClientApplicationID));
            }
            catch (Exception exception)
            {
                HandleException(exception, result);
                searcher = null;
            }

            return searcher;
        }

        /// <summary>
        /// One response object collects everything, and it is saved even when the searcher could
        /// not be created.
        /// </summary>
        private static void GetUpdates()
        {
            var result = new MissPatchOpWuaResponse();

            IUpdateSearcher searcher = PrepareWuApiSearch(result);
            if (searcher != null)
            {
                ISearchResult searchResult = Search(searcher, result);
                ProcessSearchResult(searchResult, result);
            }

            SaveToFile(result, _outputFilePath);
        }

        /// <summary>
        /// Creates the error list lazily, so it stays null, and out of the XML, until the first
        /// message arrives.
        /// </summary>
        private static void AddErrorsMessage(MissPatchOpWuaResponse result, string message)
        {
            if (result.MessagesForTableErrors == null)
            {
                result.MessagesForTableErrors = new List<string>();
            }

            result.MessagesForTableErrors.Add(message);
        }

        private static void AddLogEntry(MissPatchOpWuaResponse result, string message)
        {
            EnsureLogEntriesListExists(result);
            result.WuaLogEntries.Add(message);
        }

        /// <summary>
        /// For a COMException the entry also records Source and the HRESULT from ErrorCode; other
        /// exceptions record only their message.
        /// </summary>
        private static void AddLogEntry(MissPatchOpWuaResponse result, string message, Exception ex)
        {
            EnsureLogEntriesListExists(result);

            string log;
            var comEx = ex as COMException;
            if (comEx == null)
            {
                log = string.Format("{0}, exception details: Message = \"{1}\" ", message, ex.Message);
            }
            else
            {
                log = string.Format("{0}, exception details: Source = {1}, ErrorCode = {2}, Message = \"{3}\" ", message, comEx.Source, comEx.ErrorCode, comEx.Message);
            }

            result.WuaLogEntries.Add(log);
        }

        private static void EnsureLogEntriesListExists(MissPatchOpWuaResponse result)
        {
            if (result.WuaLogEntries == null)
            {
                result.WuaLogEntries = new List<string>();
            }
        }

        /// <summary>
        /// Reports an exception to the console and to the response, as a detailed log entry plus
        /// its message in the error list.
        /// </summary>
        private static void HandleException(Exception exception, MissPatchOpWuaResponse result)
        {
            Console.WriteLine(exception.Message);
            Console.Write(exception);
            AddLogEntry(result, "Exception thrown", exception);
            AddErrorsMessage(result, exception.Message);
        }

        /// <summary>
        /// Writes the response to the given path, replacing any existing file.
        /// </summary>
        private static void SaveToFile(MissPatchOpWuaResponse result, string outputFilePath)
        {
            var xmlns = new XmlSerializerNamespaces();
            // Mapping an empty prefix to an empty namespace stops the serializer from adding the
            // xsi and xsd namespace declarations to the root element.
            xmlns.Add("", "");

            var serializer = new XmlSerializer(typeof(MissPatchOpWuaResponse));

            using (var writer = new StreamWriter(outputFilePath))
            using (XmlWriter xmlWriter = XmlWriter.Create(writer, new XmlWriterSettings() { OmitXmlDeclaration = true }))
            {
                serializer.Serialize(xmlWriter, result, xmlns);
            }
        }

        /// <summary>
        /// Takes the value of each argument that starts with --OutFilePath, so if several match,
        /// the last one wins. A missing or empty value only prints a hint; the run continues.
        /// </summary>
        private static void ProcessArgs(string[] args)
        {
            foreach (string arg in args)
            {
                if (arg.StartsWith(OutFilePath))
                {
                    _outputFilePath = GetArgValue(arg);
                }
            }

            if (null == _outputFilePath || string.Empty == _outputFilePath)
            {
                Console.WriteLine("Specify --OutFilePath=<outputfile> arg for output file.");
            }
        }

        /// <summary>
        /// Splits on '=' dropping empty parts and accepts exactly two parts: "--OutFilePath=
        /// C:\out.xml " gives "C:\out.xml", while "--OutFilePath=" or a value containing another
        /// '=' gives an empty string.
        /// </summary>
        private static string GetArgValue(string arg)
        {
            string[] values = arg.Split(new[] { '=' }, StringSplitOptions.RemoveEmptyEntries);

            if (values.Length == 2)
            {
                return values[1].Trim();
            }

            return string.Empty;
        }
    }
}
