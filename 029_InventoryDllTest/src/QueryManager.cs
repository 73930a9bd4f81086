/*
 * Runs text searches over the inventories of all machines held by
 * InventoryManager.Instance.InvList and keeps the results. Add wraps an info class name, a member
 * name, a search string and a query kind in a QueryResult. It then hands that to one of five _Add
 * methods, which fetch each machine's values through QueryInventory and the per-class Query…Info
 * readers. Those methods filter the values by kind (any value, equal, containing, not equal, not
 * containing, compared lower-cased) and group the survivors into SingleQueryResult entries that
 * list the PC names carrying each value. Every dispatched QueryResult is appended to the list
 * behind QueryResultsList until ClearAll replaces it.
 */
using System;
using System.DirectoryServices;
using System.Collections.Generic;
using System.Management;
using System.Security.Principal;
using System.Security.Permissions;
using log4net;

namespace InventoryDllTest
{
    /// <summary>
    /// Holds one list of finished query results and builds new ones on demand from the shared
    /// inventory singleton. No query is re-run later. Each QueryResult is computed once, when Add
    /// is called, from the inventories present at that moment, so inventories added or changed
    /// afterwards are not reflected in results already stored.
    /// </summary>
    public class QueryManager
    {
        #region private variables
        /// <summary>
        /// The only state of the class: one QueryResult per successful Add call, in call order. The
        /// constructor creates it and ClearAll swaps in a new one, so it is never null between
        /// public calls.
        /// </summary>
        private List<QueryResult> _listQueryResults;

        #endregion private variables

        #region public Properties

        /// <summary>
        /// Hands out the live list itself, not a copy, so callers see later additions and can also
        /// modify it. After ClearAll this property returns a different list object than before.
        /// </summary>
        public List<QueryResult> QueryResultsList
        {
            get
            {
                return _listQueryResults;
            }
        }

        #endregion public Properties

        #region Constructors
        /// <summary>
        /// Starts with an empty result list so Add can append immediately and QueryResultsList
        /// never returns null.
        /// </summary>
        public QueryManager()
        {
            _listQueryResults = new List<QueryResult>();
        }

        #endregion Constructor

        #region public methods

        /// <summary>
        /// Discards every stored result by replacing the list object rather than emptying it. A
        /// reference obtained earlier from QueryResultsList still points at the old list and keeps
        /// its results, so callers must read the property again after clearing to see the empty
        /// list.
        /// </summary>
        public void ClearAll()
        {
            // The list is rebuilt on the next line, so the null is only visible within this
            // method.
            _listQueryResults = null;
            _listQueryResults = new List<QueryResult>();
        }

        /// <summary>
        /// Builds one query from its four inputs, evaluates it at once against every inventory, and
        /// appends the outcome to the result list. strInfoType must be a name of
        /// EInventoryItem_WMIClass and strSingleInfo a member name of the matching per-class enum,
        /// or QueryInventory throws ArgumentException and nothing is appended. strInputString is
        /// read by the four match/avoid kinds and ignored by QueryType_FINDALL. A type value with
        /// no case in the switch below creates the QueryResult but adds nothing.
        /// </summary>
        public void Add(EQueryType type, string strInfoType, string strSingleInfo, string strInputString)
        {
            // The four inputs are stored on the QueryResult so the evaluating methods can read
            // them from one object and callers can later see which query produced which matches.
            QueryResult entryToAdd = new QueryResult();
            entryToAdd.Info = strInfoType;
            entryToAdd.MemberToSearch = strSingleInfo;
            entryToAdd.InputString = strInputString;
            entryToAdd.QueryType = type;

            // Each of the five cases both fills SingleResults and appends the QueryResult, so
            // nothing further happens here after dispatch.
            switch (type)
            {
                case EQueryType.QueryType_FINDALL:
                    {
                        _AddFindAllQuery(entryToAdd);
                        break;
                    }
                case EQueryType.QueryType_MATCHEXACT:
                    {
                        _AddMatchExactQuery(entryToAdd);
                        break;
                    }
                case EQueryType.QueryType_MATCHSEQ:
                    {
                        _AddMatchSequenceQuery(entryToAdd);
                        break;
                    }
                case EQueryType.QueryType_AVOIDEXACT:
                    {
                        _AddAvoidExactQuery(entryToAdd);
                        break;
                    }
                case EQueryType.QueryType_AVOIDSEQ:
                    {
                        _AddAvoidSequenceQuery(entryToAdd);
                        break;
                    }
            }
        }
        #endregion public methods

        #region private methods - general

        /// <summary>
        /// Collects every distinct value of the chosen member across all machines, with no
        /// filtering, and records which PCs have each value. Values are grouped by exact raw
        /// string. For PRODUCT this is the whole composite string from QueryProductInfo, with its
        /// \x01 separators, because this method does no field extraction. The QueryResult's
        /// InputString is not consulted.
        /// </summary>
        private void _AddFindAllQuery(QueryResult queryResult)
        {
            // Machines are visited in InvList order, so within each value's PCNames the machine
            // names appear in the order their first matching device was reached.
            foreach (Inventory currInventory in InventoryManager.Instance.InvList)
            {
                // QueryInventory yields one string per device of the chosen class on this machine.
                // A machine with two disk drives gives two strings, possibly identical, and a
                // machine with none gives an empty list and contributes nothing.
                foreach (string currResult in QueryInventory(currInventory, queryResult.Info, queryResult.MemberToSearch))
                {
                    // true means no existing entry holds this value yet and a new one must be
                    // created. It is set back to true before each comparison in the scan, so only
                    // the last comparison before the scan ends decides, and the break keeps that
                    // comparison the matching one.
                    bool retValue = true;

                    // Linear scan of the entries gathered so far. Cost grows with the number of
                    // distinct values times the number of returned strings, which matters for
                    // classes like PRODUCT where one machine may return hundreds of strings.
                    foreach (SingleQueryResult currSingleResult in queryResult.SingleResults)
                    {
                        retValue = true;
                        // Ordinal, case-sensitive comparison. "Intel" from one machine and "INTEL"
                        // from another therefore become two separate entries.
                        if (currSingleResult.ReturnedString == currResult)
                        {
                            // Starts true; it turns false when this machine is already listed
                            // under this value. That happens when a machine has several devices
                            // returning the same string, so each PC appears at most once per
                            // value.
                            bool retFind = true;
                            //check that what is being added is not already in the list of PCnames
                            foreach (string currPC in currSingleResult.PCNames)
                            {
                                // The scan carries on after a hit. Because retFind only ever moves
                                // from true to false, the outcome is the same as stopping at the
                                // first hit.
                                if (currPC == currInventory.PCName)
                                {
                                    retFind = false;
                                }
                            }
                            // Example: a machine with two network adapters both reporting
                            // "Realtek" reaches this point twice for the same entry. The first
                            // pass (or the creation below) lists the PC and the second pass finds
                            // it and skips the add.
                            if (retFind)
                            {
                                currSingleResult.PCNames.Add(currInventory.PCName);
                            }
                            // Marks the value as already present so no duplicate entry is made.
                            // The break is correct because each ReturnedString occurs at most once
                            // in SingleResults: entries are only created when the scan found no
                            // equal string.
                            retValue = false;
                            break;
                        }
                    }
                    // Trace: machine A returns ["X","Y"] and machine B returns ["X"]. After A, the
                    // entries are X:[A] and Y:[A]. B's "X" finds the X entry, so retValue is
                    // false, B is appended, and the result is X:[A,B], Y:[A].
                    if (retValue)
                    {
                        SingleQueryResult entryToAdd = new SingleQueryResult();
                        entryToAdd.PCNames.Add(currInventory.PCName);
                        entryToAdd.ReturnedString = currResult;
                        queryResult.SingleResults.Add(entryToAdd);
                    }
                }
            }
            // Appended even when no machine returned anything, so one Add of this kind always adds
            // exactly one QueryResult unless QueryInventory throws first.
            _listQueryResults.Add(queryResult);
        }

        /// <summary>
        /// Keeps only values equal to InputString, ignoring case, and groups them by PC like
        /// FindAll. For the PRODUCT class, the comparison uses the single field named by
        /// MemberToSearch, cut out of the composite product string. The stored ReturnedString is
        /// still the raw value, so for products it is the full composite, and grouping is by that
        /// raw string rather than by the compared text.
        /// </summary>
        private void _AddMatchExactQuery(QueryResult queryResult)
        {
            // Declared once for the whole method, unlike in _AddFindAllQuery. It only becomes
            // false inside a scan of a non-empty SingleResults, and that scan resets it to true
            // before each test. So while SingleResults is still empty it keeps its initial true,
            // and the first match creates an entry.
            bool retValue = true;


            foreach (Inventory currInventory in InventoryManager.Instance.InvList)//goes through entire list
            {

                // One entry per device instance of the chosen class on this machine, in the order
                // the inventory stores them.
                List<String> returnedStrings = QueryInventory(currInventory, queryResult.Info, queryResult.MemberToSearch);

                // An empty list would skip the loop anyway. With no returned strings, InputString
                // is never lowered here, so a null InputString goes unnoticed for machines without
                // devices of this class.
                if (returnedStrings.Count > 0)//no point continuing if doesn't find any returned strings
                {
                    foreach (string currListResult in returnedStrings)
                    {
                        // InputString is lowered once per returned string. It must not be null
                        // when any value exists, since ToLower would throw NullReferenceException
                        // and abort the Add without appending the result.
                        string input = queryResult.InputString;
                        // Lowering both sides with the current culture's rules makes the test
                        // case-insensitive. The original casing survives in currListResult, which
                        // is what gets stored.
                        string currResult = currListResult.ToLower();
                        string checkString = input.ToLower();

                        // if looking for INFO (case sensitive) member in the PRODUCT class, need to parse the returned result of QueryProductInfo()                            
                        if (queryResult.Info == "PRODUCT")
                        {
                            // Only these six uppercase member names pick a field; the test is
                            // case-sensitive. Any other member name leaves currResult as the whole
                            // lower-cased composite string, which then only matches an input equal
                            // to the entire "name=…\x01vendor=…" text.
                            switch (queryResult.MemberToSearch)
                            {
                                case "NAME"://when querying, really only care about order of returned results, in this case, Name is first item returned from QueryProductInfo()
                                    {
                                        // Trace: currListResult "name=Foo
                                        // Tool\x01vendor=Acme\x01…" splits on \x01 to "name=Foo
                                        // Tool" at index 0, and that splits on '=' to "Foo Tool",
                                        // giving "foo tool". Only the text between the first and
                                        // second '=' is kept, so a name "a=b" compares as "a". An
                                        // empty field gives "".
                                        currResult = currListResult.Split('\x01')[0].Split('=')[1].ToLower();
                                        break;
                                    }
                                case "VENDOR":
                                    {

                                        // Index 1 is the vendor segment because QueryProductInfo
                                        // concatenates name, vendor, version, installdate,
                                        // installlocation, uninstallstring in that order. Changing
                                        // that order requires changing these indices in all four
                                        // match and avoid methods.
                                        currResult = currListResult.Split('\x01')[1].Split('=')[1].ToLower();

                                        break;
                                    }
                                case "VERSION":
                                    {
                                        // Third segment, "version=…", so the text after its first
                                        // '=' is the product version as stored.
                                        currResult = currListResult.Split('\x01')[2].Split('=')[1].ToLower();
                                        break;
                                    }
                                case "INSTALLDATE":
                                    {
                                        // Fourth segment, "installdate=…". The date is compared as
                                        // text, so "20200101" and "2020-01-01" never match each
                                        // other.
                                        currResult = currListResult.Split('\x01')[3].Split('=')[1].ToLower();
                                        break;
                                    }
                                case "INSTALLLOCATION":
                                    {
                                        // Fifth segment. A location containing '=' would be cut at
                                        // that character by the second Split.
                                        currResult = currListResult.Split('\x01')[4].Split('=')[1].ToLower();
                                        break;
                                    }
                                case "UNINSTALLSTRING":
                                    {
                                        // Last segment. It has no trailing \x01, so index 5 exists
                                        // whenever all six fields were concatenated.
                                        currResult = currListResult.Split('\x01')[5].Split('=')[1].ToLower();
                                        break;
                                    }
                            }
                        }

                        // Whole-string equality after lowering. Input "intel corporation" matches
                        // "Intel Corporation", but input "Intel" does not; a substring search
                        // needs QueryType_MATCHSEQ.
                        if (currResult == checkString)
                        {
                            // Looks for an entry already holding this raw value, so machines
                            // sharing it are merged under one entry.
                            foreach (SingleQueryResult currResultInList in queryResult.SingleResults)
                            {
                                retValue = true;
                                // The key is the raw, unlowered value. Values "Intel" and "INTEL"
                                // both match input "intel" but become two entries. Two products
                                // named Foo with different versions also stay separate under a
                                // NAME query, since their composite strings differ.
                                if (currResultInList.ReturnedString == currListResult)
                                {

                                    // Becomes false when this PC is already listed, keeping each
                                    // machine at most once per value even if several of its
                                    // devices return the same string.
                                    bool retBool = true;

                                    foreach (string currPC in currResultInList.PCNames)
                                    {
                                        if (currPC == currInventory.PCName)
                                        {
                                            retBool = false;
                                        }
                                    }

                                    // Adds this machine to the existing entry for a value that
                                    // other machines, or an earlier device of this one, already
                                    // produced.
                                    if (retBool)
                                    {
                                        currResultInList.PCNames.Add(currInventory.PCName);
                                    }
                                    // Signals that an entry exists; the break is safe because raw
                                    // values are unique across SingleResults.
                                    retValue = false;
                                    break;
                                }

                            }

                            // Reached with true either when SingleResults was empty or when the
                            // scan ended without an equal raw string.
                            if (retValue)
                            {
                                SingleQueryResult entryToAdd = new SingleQueryResult();
                                entryToAdd.PCNames.Add(currInventory.PCName);
                                // The raw value is stored, not the lower-cased or extracted text.
                                // For PRODUCT, display code receives the whole \x01-separated
                                // string.
                                entryToAdd.ReturnedString = currListResult;
                                queryResult.SingleResults.Add(entryToAdd);

                            }
                        }
                    }


                }
            }


            // Appended even when nothing matched, giving a QueryResult with an empty
            // SingleResults.
            _listQueryResults.Add(queryResult);

        }

        /// <summary>
        /// Keeps values that contain InputString anywhere, ignoring case, and groups them by PC.
        /// Product fields are extracted exactly as in _AddMatchExactQuery. The stored
        /// ReturnedString is the raw value, so grouping and display use the unlowered text and, for
        /// products, the full composite string.
        /// </summary>
        private void _AddMatchSequenceQuery(QueryResult queryResult)
        {
            // Holds its initial true until a scan over a non-empty SingleResults sets it; each
            // scan step resets it first, so the last tested entry decides, with the break stopping
            // on a match.
            bool retValue = true;

            foreach (Inventory currInventory in InventoryManager.Instance.InvList)
            {
                foreach (string currListResult in QueryInventory(currInventory, queryResult.Info, queryResult.MemberToSearch))
                {
                    // InputString must be non-null whenever any value is returned, because it is
                    // lowered here.
                    string input = queryResult.InputString;
                    string currResult = currListResult.ToLower();
                    string checkString = input.ToLower();

                    // if looking for INFO (case sensitive) member in the PRODUCT class, need to parse the returned result of QueryProductInfo()                            
                    if (queryResult.Info == "PRODUCT")
                    {
                        // Same field picking as the exact-match method; unknown member names leave
                        // the whole composite string to be searched, so input "vendor=" would then
                        // match every product.
                        switch (queryResult.MemberToSearch)
                        {
                            case "NAME"://when querying, really only care about order of returned results, in this case, Name is first item returned from QueryProductInfo()
                            {
                                    // Trace: "name=Office Suite\x01…" gives "office suite", which
                                    // contains input "suite".
                                    currResult = currListResult.Split('\x01')[0].Split('=')[1].ToLower();
                                    break;
                            }
                            case "VENDOR":
                            {
                                    
                                    // The vendor segment is second in QueryProductInfo's order.
                                    currResult = currListResult.Split('\x01')[1].Split('=')[1].ToLower();

                                    break;
                            }
                            case "VERSION":
                            {
                                    // Version text is searched as a substring, so input "1.2" also
                                    // matches "11.2" and "1.20".
                                    currResult = currListResult.Split('\x01')[2].Split('=')[1].ToLower();
                                    break;
                            }
                            case "INSTALLDATE":
                            {
                                    // Substring search over the stored date text.
                                    currResult = currListResult.Split('\x01')[3].Split('=')[1].ToLower();
                                    break;
                            }
                            case "INSTALLLOCATION":
                            {
                                    // Searching the location, for example input "program files",
                                    // matches any product installed under a path containing that
                                    // text.
                                    currResult = currListResult.Split('\x01')[4].Split('=')[1].ToLower();
                                    break;
                            }
                            case "UNINSTALLSTRING":
                            {
                                    // The last segment holds the uninstall command text.
                                    currResult = currListResult.Split('\x01')[5].Split('=')[1].ToLower();
                                    break;
                            }
                        }
                    }

                    // String.Contains here is ordinal on the lowered strings. Input "soft" matches
                    // "Microsoft Corporation". An empty InputString is contained in every string,
                    // so every value matches and the result equals a FINDALL query, except that
                    // for PRODUCT the keys are the same composite strings.
                    if (currResult.Contains(checkString))
                    {
                        foreach (SingleQueryResult currResultInList in queryResult.SingleResults)
                        {
                            retValue = true;
                            // Grouping uses the raw value, so case variants of one matching value
                            // stay separate entries.
                            if (currResultInList.ReturnedString == currListResult)
                            {

                                // Prevents the same PC from being listed twice under one value.
                                bool retBool = true;

                                foreach (string currPC in currResultInList.PCNames)
                                {
                                    if (currPC == currInventory.PCName)
                                    {
                                        retBool = false;
                                    }
                                }

                                // Only machines not yet listed are appended, so PCNames stays free
                                // of duplicates.
                                if (retBool)
                                {
                                    currResultInList.PCNames.Add(currInventory.PCName);
                                }
                                // The value already has an entry; the break relies on
                                // ReturnedString being unique in SingleResults.
                                retValue = false;
                                break;
                            }

                        }

                        // No entry held this raw value, so a new one starts with just this
                        // machine.
                        if (retValue)
                        {
                            SingleQueryResult entryToAdd = new SingleQueryResult();
                            entryToAdd.PCNames.Add(currInventory.PCName);
                            // Stores the unlowered value; the filter result itself is not kept.
                            entryToAdd.ReturnedString = currListResult;
                            queryResult.SingleResults.Add(entryToAdd);

                        }
                    }
                }
            }
            // Appended whether or not anything matched.
            _listQueryResults.Add(queryResult);

        }

        /// <summary>
        /// Keeps values that are not equal to InputString, ignoring case, and groups them by PC.
        /// The test is per value, not per machine: a PC with two devices, one equal to the input
        /// and one not, is still listed under the non-equal value. Product fields are extracted as
        /// in the match methods, and entries are keyed by the raw value.
        /// </summary>
        private void _AddAvoidExactQuery(QueryResult queryResult)
        {
            // Starts true and is only set inside a scan of a non-empty SingleResults, so the first
            // surviving value always creates an entry.
            bool retValue = true;

            foreach (Inventory currInventory in InventoryManager.Instance.InvList)
            {
                foreach (string currListResult in QueryInventory(currInventory, queryResult.Info, queryResult.MemberToSearch))
                {
                    // InputString must not be null when values exist, since it is lowered here.
                    string input = queryResult.InputString;
                    string currResult = currListResult.ToLower();
                    string checkString = input.ToLower();

                    // if looking for INFO (case sensitive) member in the PRODUCT class, need to parse the returned result of QueryProductInfo()                            
                    if (queryResult.Info == "PRODUCT")
                    {
                        // Picks the product field to compare; other member names compare the whole
                        // lower-cased composite string, which almost never equals the input, so
                        // nearly every product passes.
                        switch (queryResult.MemberToSearch)
                        {
                            case "NAME"://when querying, really only care about order of returned results, in this case, Name is first item returned from QueryProductInfo()
                            {
                                    // Trace: "name=Foo\x01…" gives "foo"; with input "Foo" this
                                    // product is excluded, with input "Bar" it is kept.
                                    currResult = currListResult.Split('\x01')[0].Split('=')[1].ToLower();
                                    break;
                            }
                            case "VENDOR":
                            {
                                    
                                    // Second segment of the composite string, the vendor.
                                    currResult = currListResult.Split('\x01')[1].Split('=')[1].ToLower();

                                    break;
                            }
                            case "VERSION":
                            {
                                    // Third segment, the version text.
                                    currResult = currListResult.Split('\x01')[2].Split('=')[1].ToLower();
                                    break;
                            }
                            case "INSTALLDATE":
                            {
                                    // Fourth segment, the install date text.
                                    currResult = currListResult.Split('\x01')[3].Split('=')[1].ToLower();
                                    break;
                            }
                            case "INSTALLLOCATION":
                            {
                                    // Fifth segment, the install location; only text up to a
                                    // further '=' is compared.
                                    currResult = currListResult.Split('\x01')[4].Split('=')[1].ToLower();
                                    break;
                            }
                            case "UNINSTALLSTRING":
                            {
                                    // Sixth and last segment, the uninstall string.
                                    currResult = currListResult.Split('\x01')[5].Split('=')[1].ToLower();
                                    break;
                            }
                        }
                    }

                    // Keeps everything except exact, case-insensitive equals. Input "intel" drops
                    // "Intel" and "INTEL" but keeps "Intel Corporation". An empty InputString
                    // drops only empty values.
                    if (currResult != checkString)
                    {
                        foreach (SingleQueryResult currResultInList in queryResult.SingleResults)
                        {
                            retValue = true;
                            // Raw-value key, so surviving values are merged across machines only
                            // when their original text is identical.
                            if (currResultInList.ReturnedString == currListResult)
                            {

                                // Turns false when this machine is already listed for this value.
                                bool retBool = true;

                                foreach (string currPC in currResultInList.PCNames)
                                {
                                    if (currPC == currInventory.PCName)
                                    {
                                        retBool = false;
                                    }
                                }

                                // Adds the machine only once per value.
                                if (retBool)
                                {
                                    currResultInList.PCNames.Add(currInventory.PCName);
                                }
                                // An entry for this value exists; stop scanning since values are
                                // unique in SingleResults.
                                retValue = false;
                                break;
                            }

                        }

                        // True here means no entry held this raw value, including the case of an
                        // empty SingleResults.
                        if (retValue)
                        {
                            SingleQueryResult entryToAdd = new SingleQueryResult();
                            entryToAdd.PCNames.Add(currInventory.PCName);
                            // The stored text is the original, not the lowered comparison text.
                            entryToAdd.ReturnedString = currListResult;
                            queryResult.SingleResults.Add(entryToAdd);

                        }
                    }
                }
            }
            // Appended even if every value equalled the input and SingleResults stayed empty.
            _listQueryResults.Add(queryResult);

        }
        /// <summary>
        /// Keeps values that do not contain InputString anywhere, ignoring case, and groups them by
        /// PC. As with the exact avoid method, this works per value: a machine is listed under each
        /// of its values that lacks the text, even if another of its values contains it. Product
        /// fields are extracted as in the match methods and entries keyed by raw value.
        /// </summary>
        private void _AddAvoidSequenceQuery(QueryResult queryResult)
        {
            // Only set inside a scan over a non-empty SingleResults, so it is true whenever that
            // list is still empty.
            bool retValue = true;

            foreach (Inventory currInventory in InventoryManager.Instance.InvList)
            {
                foreach (string currListResult in QueryInventory(currInventory, queryResult.Info, queryResult.MemberToSearch))
                {
                    // InputString is lowered for every returned value and must be non-null once
                    // any value exists.
                    string input = queryResult.InputString;
                    string currResult = currListResult.ToLower();
                    string checkString = input.ToLower();

                    // if looking for INFO (case sensitive) member in the PRODUCT class, need to parse the returned result of QueryProductInfo()                            
                    if (queryResult.Info == "PRODUCT")
                    {
                        // Same six product fields; with any other member name the whole composite
                        // string is searched, so input "name=" would exclude every product.
                        switch (queryResult.MemberToSearch)
                        {
                            case "NAME"://when querying, really only care about order of returned results, in this case, Name is first item returned from QueryProductInfo()
                            {
                                // Trace: "name=Media Player\x01…" gives "media player"; input
                                // "player" excludes it, input "editor" keeps it.
                                currResult = currListResult.Split('\x01')[0].Split('=')[1].ToLower();
                                break;
                            }
                            case "VENDOR":
                            {

                                // Vendor segment, second in the composite string.
                                currResult = currListResult.Split('\x01')[1].Split('=')[1].ToLower();

                                break;
                            }
                            case "VERSION":
                            {
                                // Version segment; input "1." excludes every version text
                                // containing that substring.
                                currResult = currListResult.Split('\x01')[2].Split('=')[1].ToLower();
                                break;
                            }
                            case "INSTALLDATE":
                            {
                                // Install date segment, searched as text.
                                currResult = currListResult.Split('\x01')[3].Split('=')[1].ToLower();
                                break;
                            }
                            case "INSTALLLOCATION":
                            {
                                // Install location segment; input "windows" excludes products
                                // whose location text contains it.
                                currResult = currListResult.Split('\x01')[4].Split('=')[1].ToLower();
                                break;
                            }
                            case "UNINSTALLSTRING":
                            {
                                // Uninstall string segment, the last in the composite.
                                currResult = currListResult.Split('\x01')[5].Split('=')[1].ToLower();
                                break;
                            }
                        }
                    }

                    // Empty InputString is contained in every string, so this test is false for
                    // everything and the result has no entries. Input "micro" drops "Microsoft"
                    // but keeps "Intel".
                    if (!currResult.Contains(checkString))
                    {
                        foreach (SingleQueryResult currResultInList in queryResult.SingleResults)
                        {
                            retValue = true;
                            // Entries are keyed by the unlowered value, so "Acme" and "ACME" that
                            // both lack the input become two entries.
                            if (currResultInList.ReturnedString == currListResult)
                            {

                                // Becomes false when this machine is already listed for this
                                // value.
                                bool retBool = true;

                                foreach (string currPC in currResultInList.PCNames)
                                {
                                    if (currPC == currInventory.PCName)
                                    {
                                        retBool = false;
                                    }
                                }

                                // Keeps each machine at most once under a value.
                                if (retBool)
                                {
                                    currResultInList.PCNames.Add(currInventory.PCName);
                                }
                                // The value has its entry already; break is safe because
                                // ReturnedString values never repeat in SingleResults.
                                retValue = false;
                                break;
                            }

                        }

                        // Creates the entry the first time a surviving raw value is seen.
                        if (retValue)
                        {
                            SingleQueryResult entryToAdd = new SingleQueryResult();
                            entryToAdd.PCNames.Add(currInventory.PCName);
                            // Stores the original value rather than the lowered comparison text.
                            entryToAdd.ReturnedString = currListResult;
                            queryResult.SingleResults.Add(entryToAdd);

                        }
                    }
                }
            }
            // Appended regardless of how many values survived.
            _listQueryResults.Add(queryResult);

        }
        #endregion private methods

        #region single inventory query methods

        /// <summary>
        /// Reads one member of one WMI class from a single machine's inventory, returning one
        /// string per device of that class in collection order. Both names are turned into enums
        /// with Enum.Parse, which is case-sensitive, accepts numeric strings, and throws
        /// ArgumentException for unknown names. A class with zero devices returns an empty list
        /// without parsing strSingleInfo at all. A parsed class value with no case here also
        /// returns an empty list.
        /// </summary>
        private List<String> QueryInventory(Inventory inv, String strInfoType, String strSingleInfo)
        {
            // Starts empty and only grows inside the class case, so a machine without devices of
            // the class contributes nothing to the caller's loops.
            List<String> retList = new List<string>();
            // Runs once per machine before any device is read. An unknown strInfoType throws here
            // and aborts the whole Add before its QueryResult is appended. If InvList is empty
            // this line never runs, so even an unknown class name then yields an empty appended
            // result.
            EInventoryItem_WMIClass selectedInfo = (EInventoryItem_WMIClass)(Enum.Parse(typeof(EInventoryItem_WMIClass), strInfoType));
            // Each case follows one pattern: loop i from 0 to the class collection's Count, parse
            // the member name into that class's enum, and append the reader's string for device i.
            switch (selectedInfo)
            {
                case EInventoryItem_WMIClass.BASEBOARD:
                {
                    // Indices run from 0 to Count-1, so the reader's inv.BaseBoard[iIndex] lookup
                    // is always in range.
                    for (int i = 0; i < inv.BaseBoard.Count; i++)
                    {
                        // The member name is parsed inside the loop, so an unknown member only
                        // throws when the machine has at least one baseboard. With zero baseboards
                        // the bad name passes silently and the list stays empty.
                        EInventoryItem_BASEBOARD selectedSingleInfo = (EInventoryItem_BASEBOARD)(Enum.Parse(typeof(EInventoryItem_BASEBOARD), strSingleInfo));
                        retList.Add(QueryBaseBoardInfo(inv, selectedSingleInfo, i));
                    }

                    break;
                }

            // Same pattern over inv.Battery; an unknown member name throws only if the machine has
            // a battery.
            case EInventoryItem_WMIClass.BATTERY:
            {
                for (int i = 0; i < inv.Battery.Count; i++)
                {
                    EInventoryItem_BATTERY selectedSingleInfo = (EInventoryItem_BATTERY)(Enum.Parse(typeof(EInventoryItem_BATTERY), strSingleInfo));
                    retList.Add(QueryBatteryInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // BIOS entries come from inv.BIOS, one string per stored BIOS record.
            case EInventoryItem_WMIClass.BIOS:
            {
                for (int i = 0; i < inv.BIOS.Count; i++)
                {
                    EInventoryItem_BIOS selectedSingleInfo = (EInventoryItem_BIOS)(Enum.Parse(typeof(EInventoryItem_BIOS), strSingleInfo));
                    retList.Add(QueryBIOSInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // One string per optical drive stored in inv.CDROM.
            case EInventoryItem_WMIClass.CDROM:
            {
                for (int i = 0; i < inv.CDROM.Count; i++)
                {
                    EInventoryItem_CDROM selectedSingleInfo = (EInventoryItem_CDROM)(Enum.Parse(typeof(EInventoryItem_CDROM), strSingleInfo));
                    retList.Add(QueryCDROMInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // One string per ComputerSystem record of the machine.
            case EInventoryItem_WMIClass.COMPUTERSYSTEM:
            {
                for (int i = 0; i < inv.ComputerSystem.Count; i++)
                {
                    EInventoryItem_COMPUTERSYSTEM selectedSingleInfo = (EInventoryItem_COMPUTERSYSTEM)(Enum.Parse(typeof(EInventoryItem_COMPUTERSYSTEM), strSingleInfo));
                    retList.Add(QueryComputerSystemInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // One string per disk drive; a machine with three drives yields three strings,
            // possibly equal.
            case EInventoryItem_WMIClass.DISKDRIVE:
            {
                for (int i = 0; i < inv.DiskDrive.Count; i++)
                {
                    EInventoryItem_DISKDRIVE selectedSingleInfo = (EInventoryItem_DISKDRIVE)(Enum.Parse(typeof(EInventoryItem_DISKDRIVE), strSingleInfo));
                    retList.Add(QueryDiskDriveInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // One string per display stored in inv.Display.
            case EInventoryItem_WMIClass.DISPLAY:
            {
                for (int i = 0; i < inv.Display.Count; i++)
                {
                    EInventoryItem_DISPLAY selectedSingleInfo = (EInventoryItem_DISPLAY)(Enum.Parse(typeof(EInventoryItem_DISPLAY), strSingleInfo));
                    retList.Add(QueryDisplayInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // One string per entry in inv.Fan; machines without fan records contribute nothing.
            case EInventoryItem_WMIClass.FAN:
            {
                for (int i = 0; i < inv.Fan.Count; i++)
                {
                    EInventoryItem_FAN selectedSingleInfo = (EInventoryItem_FAN)(Enum.Parse(typeof(EInventoryItem_FAN), strSingleInfo));
                    retList.Add(QueryFanInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // Reads inv.HeatPipe through QueryHeatpipeInfo.
            case EInventoryItem_WMIClass.HEATPIPE:
            {
                for (int i = 0; i < inv.HeatPipe.Count; i++)
                {
                    EInventoryItem_HEATPIPE selectedSingleInfo = (EInventoryItem_HEATPIPE)(Enum.Parse(typeof(EInventoryItem_HEATPIPE), strSingleInfo));
                    retList.Add(QueryHeatpipeInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // Reads inv.IdeController through QueryIDEInfo.
            case EInventoryItem_WMIClass.IDECONTROLLER:
            {
                for (int i = 0; i < inv.IdeController.Count; i++)
                {
                    EInventoryItem_IDECONTROLLER selectedSingleInfo = (EInventoryItem_IDECONTROLLER)(Enum.Parse(typeof(EInventoryItem_IDECONTROLLER), strSingleInfo));
                    retList.Add(QueryIDEInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // Reads inv.IEEE1394Controller through QueryIEEE1394Info.
            case EInventoryItem_WMIClass.IEEE1394CONTROLLER:
            {
                for (int i = 0; i < inv.IEEE1394Controller.Count; i++)
                {
                    EInventoryItem_IEEE1394CONTROLLER selectedSingleInfo = (EInventoryItem_IEEE1394CONTROLLER)(Enum.Parse(typeof(EInventoryItem_IEEE1394CONTROLLER), strSingleInfo));
                    retList.Add(QueryIEEE1394Info(inv, selectedSingleInfo, i));
                }

                break;
            }

            // Reads inv.IrDevice through QueryIRInfo.
            case EInventoryItem_WMIClass.IRDEVICE:
            {
                for (int i = 0; i < inv.IrDevice.Count; i++)
                {
                    EInventoryItem_IRDEVICE selectedSingleInfo = (EInventoryItem_IRDEVICE)(Enum.Parse(typeof(EInventoryItem_IRDEVICE), strSingleInfo));
                    retList.Add(QueryIRInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // One string per keyboard in inv.Keyboard.
            case EInventoryItem_WMIClass.KEYBOARD:
            {
                for (int i = 0; i < inv.Keyboard.Count; i++)
                {
                    EInventoryItem_KEYBOARD selectedSingleInfo = (EInventoryItem_KEYBOARD)(Enum.Parse(typeof(EInventoryItem_KEYBOARD), strSingleInfo));
                    retList.Add(QueryKeyboardInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // The MEMORY class reads the inv.MemoryBank collection, one string per stored memory
            // entry.
            case EInventoryItem_WMIClass.MEMORY:
            {
                for (int i = 0; i < inv.MemoryBank.Count; i++)
                {
                    EInventoryItem_MEMORY selectedSingleInfo = (EInventoryItem_MEMORY)(Enum.Parse(typeof(EInventoryItem_MEMORY), strSingleInfo));
                    retList.Add(QueryMemoryInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // One string per network adapter; adapters without an address still produce a string.
            case EInventoryItem_WMIClass.NETWORKADAPTER:
            {
                for (int i = 0; i < inv.NetworkAdapter.Count; i++)
                {
                    EInventoryItem_NETWORKADAPTER selectedSingleInfo = (EInventoryItem_NETWORKADAPTER)(Enum.Parse(typeof(EInventoryItem_NETWORKADAPTER), strSingleInfo));
                    retList.Add(QueryNetworkAdapterInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // The OS class reads inv.OperatingSystem.
            case EInventoryItem_WMIClass.OS:
            {
                for (int i = 0; i < inv.OperatingSystem.Count; i++)
                {
                    EInventoryItem_OS selectedSingleInfo = (EInventoryItem_OS)(Enum.Parse(typeof(EInventoryItem_OS), strSingleInfo));
                    retList.Add(QueryOSInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // One string per parallel port record.
            case EInventoryItem_WMIClass.PARALLELPORT:
            {
                for (int i = 0; i < inv.ParallelPort.Count; i++)
                {
                    EInventoryItem_PARALLELPORT selectedSingleInfo = (EInventoryItem_PARALLELPORT)(Enum.Parse(typeof(EInventoryItem_PARALLELPORT), strSingleInfo));
                    retList.Add(QueryParallelPortInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // The PCMCIA class reads inv.PcmciaController through QueryPCMCIAInfo.
            case EInventoryItem_WMIClass.PCMCIA:
            {
                for (int i = 0; i < inv.PcmciaController.Count; i++)
                {
                    EInventoryItem_PCMCIA selectedSingleInfo = (EInventoryItem_PCMCIA)(Enum.Parse(typeof(EInventoryItem_PCMCIA), strSingleInfo));
                    retList.Add(QueryPCMCIAInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // One string per pointing device record.
            case EInventoryItem_WMIClass.POINTINGDEVICE:
            {
                for (int i = 0; i < inv.PointingDevice.Count; i++)
                {
                    EInventoryItem_POINTINGDEVICE selectedSingleInfo = (EInventoryItem_POINTINGDEVICE)(Enum.Parse(typeof(EInventoryItem_POINTINGDEVICE), strSingleInfo));
                    retList.Add(QueryPointingDeviceInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // Reads inv.PortableBattery, a collection separate from inv.Battery.
            case EInventoryItem_WMIClass.PORTABLEBATTERY:
            {
                for (int i = 0; i < inv.PortableBattery.Count; i++)
                {
                    EInventoryItem_PORTABLEBATTERY selectedSingleInfo = (EInventoryItem_PORTABLEBATTERY)(Enum.Parse(typeof(EInventoryItem_PORTABLEBATTERY), strSingleInfo));
                    retList.Add(QueryPortableBatteryInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // One string per port connector record.
            case EInventoryItem_WMIClass.PORTCONNECTOR:
            {
                for (int i = 0; i < inv.PortConnector.Count; i++)
                {
                    EInventoryItem_PORTCONNECTOR selectedSingleInfo = (EInventoryItem_PORTCONNECTOR)(Enum.Parse(typeof(EInventoryItem_PORTCONNECTOR), strSingleInfo));
                    retList.Add(QueryPortConnectorInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // Reads inv.POTSModem through QueryPOTSInfo.
            case EInventoryItem_WMIClass.POTSMODEM:
            {
                for (int i = 0; i < inv.POTSModem.Count; i++)
                {
                    EInventoryItem_POTSMODEM selectedSingleInfo = (EInventoryItem_POTSMODEM)(Enum.Parse(typeof(EInventoryItem_POTSMODEM), strSingleInfo));
                    retList.Add(QueryPOTSInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // One string per printer in inv.Printer.
            case EInventoryItem_WMIClass.PRINTER:
            {
                for (int i = 0; i < inv.Printer.Count; i++)
                {
                    EInventoryItem_PRINTER selectedSingleInfo = (EInventoryItem_PRINTER)(Enum.Parse(typeof(EInventoryItem_PRINTER), strSingleInfo));
                    retList.Add(QueryPrinterInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // One string per processor record in inv.Processor.
            case EInventoryItem_WMIClass.PROCESSOR:
            {
                for (int i = 0; i < inv.Processor.Count; i++)
                {
                    EInventoryItem_PROCESSOR selectedSingleInfo = (EInventoryItem_PROCESSOR)(Enum.Parse(typeof(EInventoryItem_PROCESSOR), strSingleInfo));
                    retList.Add(QueryProcessorInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // The member is still parsed, so it must be a valid EInventoryItem_PRODUCT name, but
            // QueryProductInfo returns the same composite string whatever member is chosen. Field
            // selection happens later in the match and avoid methods.
            case EInventoryItem_WMIClass.PRODUCT:
            {
                for (int i = 0; i < inv.Product.Count; i++)
                {
                    EInventoryItem_PRODUCT selectedSingleInfo = (EInventoryItem_PRODUCT)(Enum.Parse(typeof(EInventoryItem_PRODUCT), strSingleInfo));
                    retList.Add(QueryProductInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // Reads inv.Refrigeration.
            case EInventoryItem_WMIClass.REFRIGERATION:
            {
                for (int i = 0; i < inv.Refrigeration.Count; i++)
                {
                    EInventoryItem_REFRIGERATION selectedSingleInfo = (EInventoryItem_REFRIGERATION)(Enum.Parse(typeof(EInventoryItem_REFRIGERATION), strSingleInfo));
                    retList.Add(QueryRefrigerationInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // Reads inv.ScsiController through QuerySCSIInfo.
            case EInventoryItem_WMIClass.SCSICONTROLLER:
            {
                for (int i = 0; i < inv.ScsiController.Count; i++)
                {
                    EInventoryItem_SCSICONTROLLER selectedSingleInfo = (EInventoryItem_SCSICONTROLLER)(Enum.Parse(typeof(EInventoryItem_SCSICONTROLLER), strSingleInfo));
                    retList.Add(QuerySCSIInfo(inv, selectedSingleInfo, i));
                }

                break;
            }
            // One string per serial port record.
            case EInventoryItem_WMIClass.SERIALPORT:
            {
                for (int i = 0; i < inv.SerialPort.Count; i++)
                {
                    EInventoryItem_SERIALPORT selectedSingleInfo = (EInventoryItem_SERIALPORT)(Enum.Parse(typeof(EInventoryItem_SERIALPORT), strSingleInfo));
                    retList.Add(QuerySerialPortInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

                // One string per sound device record in inv.Sound.
                case EInventoryItem_WMIClass.SOUND:
            {
                for (int i = 0; i < inv.Sound.Count; i++)
                {
                    EInventoryItem_SOUND selectedSingleInfo = (EInventoryItem_SOUND)(Enum.Parse(typeof(EInventoryItem_SOUND), strSingleInfo));
                    retList.Add(QuerySoundInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // One string per system enclosure record.
            case EInventoryItem_WMIClass.SYSTEMENCLOSURE:
            {
                for (int i = 0; i < inv.SystemEnclosure.Count; i++)
                {
                    EInventoryItem_SYSTEMENCLOSURE selectedSingleInfo = (EInventoryItem_SYSTEMENCLOSURE)(Enum.Parse(typeof(EInventoryItem_SYSTEMENCLOSURE), strSingleInfo));
                    retList.Add(QuerySystemEnclosureInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // Reads inv.UsbController through QueryUSBInfo.
            case EInventoryItem_WMIClass.USBCONTROLLER:
            {
                for (int i = 0; i < inv.UsbController.Count; i++)
                {
                    EInventoryItem_USBCONTROLLER selectedSingleInfo = (EInventoryItem_USBCONTROLLER)(Enum.Parse(typeof(EInventoryItem_USBCONTROLLER), strSingleInfo));
                    retList.Add(QueryUSBInfo(inv, selectedSingleInfo, i));
                }

                break;
            }

            // One string per video adapter record.
            case EInventoryItem_WMIClass.VIDEOADAPTER:
            {
                for (int i = 0; i < inv.VideoAdapter.Count; i++)
                {
                    EInventoryItem_VIDEOADAPTER selectedSingleInfo = (EInventoryItem_VIDEOADAPTER)(Enum.Parse(typeof(EInventoryItem_VIDEOADAPTER), strSingleInfo));
                    retList.Add(QueryVideoAdapterInfo(inv, selectedSingleInfo, i));
                }

                break;
            }
        }



            // May be empty; the callers then simply skip this machine.
            return retList;
        }

        /// <summary>
        /// Returns one stored field of baseboard number iIndex of inv, unchanged. QueryInventory
        /// guarantees iIndex is below BaseBoard.Count. Any enum value without a case, such as one
        /// Enum.Parse produced from a numeric string, falls to default and yields the empty string.
        /// </summary>
        private String QueryBaseBoardInfo(Inventory inv, EInventoryItem_BASEBOARD i, int iIndex)
        {
            String retString = "";
            // The record is fetched before the switch, so the index is used even when the member
            // has no case.
            InventoryInfo_BaseBoard tempBaseBoard = inv.BaseBoard[iIndex];

            switch (i)
            {
                // The HOSTINGBOARD member returns the IsMotherboard field.
                case EInventoryItem_BASEBOARD.HOSTINGBOARD:
                {
                    return tempBaseBoard.IsMotherboard;
                   
                }


                case EInventoryItem_BASEBOARD.MANUFACTURER:
                {
                    return tempBaseBoard.Manufacturer;
                   
                }

                case EInventoryItem_BASEBOARD.MODEL:
                {
                    return tempBaseBoard.Model;
                   
                }

                case EInventoryItem_BASEBOARD.NAME:
                {
                    return tempBaseBoard.Name;

                }


                case EInventoryItem_BASEBOARD.PRODUCT:
                {
                    return tempBaseBoard.Product;
                }


                // REQUIRESDAUGHTERBOARD returns RequiresDaughterboard as stored.
                case EInventoryItem_BASEBOARD.REQUIRESDAUGHTERBOARD:
                {
                    return tempBaseBoard.RequiresDaughterboard;
                }

                case EInventoryItem_BASEBOARD.SERIALNUMBER:
                {
                   return tempBaseBoard.SerialNumber;
                }


                case EInventoryItem_BASEBOARD.STATUS:
                {
                    return tempBaseBoard.Status;
                }

                case EInventoryItem_BASEBOARD.VERSION:
                {
                   return tempBaseBoard.Version;

                }

                // Unhandled members leave the switch and return the empty string below.
                default:
                    break;
            }
            // Only reached for members without a case; "" then takes part in matching like any
            // other value, so an avoid query keeps it and an exact query with empty input matches
            // it.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of battery number iIndex of inv. Members without a case return
        /// the empty string. Several members map to fields with different names, noted below.
        /// </summary>
        private String QueryBatteryInfo(Inventory inv, EInventoryItem_BATTERY i, int iIndex)
        {
            String retString = "";
            // iIndex comes from QueryInventory's loop, so it is within inv.Battery.
            InventoryInfo_Battery tempBattery = inv.Battery[iIndex];

            switch (i)
            {
                case EInventoryItem_BATTERY.AVAILABILITY:
                {
                    return tempBattery.Availability;
                   
                }

                case EInventoryItem_BATTERY.CHEMISTRY:
                {
                    return tempBattery.Chemistry;
                    
                }

                case EInventoryItem_BATTERY.DESIGNCAPACITY:
                {
                    return tempBattery.DesignCapacity;
                  
                }

                    case EInventoryItem_BATTERY.DESIGNVOLTAGE:
                {
                    return tempBattery.DesignVoltage;
                   
                }

                    case EInventoryItem_BATTERY.DEVICEID:
                {
                    return tempBattery.DeviceID;
                   
                }

                    case EInventoryItem_BATTERY.ESTIMATEDCHARGEREMAINING:
                {
                    return tempBattery.EstimatedChargeRemaining;
                    
                }

                    case EInventoryItem_BATTERY.ESTIMATEDRUNTIME:
                {
                    return tempBattery.EstimatedRunTime;
                   
                }

                // EXPECTEDBATTERYLIFE and EXPECTEDLIFE read two distinct fields,
                // ExpectedBatteryLife and ExpectedLife.
                case EInventoryItem_BATTERY.EXPECTEDBATTERYLIFE:
                {
                    
                    return tempBattery.ExpectedBatteryLife;
                   
                }

                case EInventoryItem_BATTERY.EXPECTEDLIFE:
                {
                   
                    return tempBattery.ExpectedLife;
                
                }

                case EInventoryItem_BATTERY.FULLCHARGECAPACITY:
                {
                    return tempBattery.FullChargeCapacity;
                   
                }

                case EInventoryItem_BATTERY.MAXRECHARGETIME:
                {
                    return tempBattery.MaxRechargeTime;
                  
                }

                case EInventoryItem_BATTERY.NAME:
                {
                    return tempBattery.Name;
                
                }

                // RECHARGETIME returns the BatteryRechargeTime field.
                case EInventoryItem_BATTERY.RECHARGETIME:
                {
                    return tempBattery.BatteryRechargeTime;
                    
                }

                // STATUS returns BatteryStatus, not a field named Status.
                case EInventoryItem_BATTERY.STATUS:
                {
                    
                    return tempBattery.BatteryStatus;
                    
                }

                case EInventoryItem_BATTERY.TIMEONBATTERY:
                {
                   
                    return tempBattery.TimeOnBattery;
                   
                }

                case EInventoryItem_BATTERY.TIMETOFULLCHARGE:
                {
                    
                    return tempBattery.TimeToFullCharge;
                    
                }

                // Members without a case fall through to the empty string.
                default:
                    break;
            }
            return retString;
        }




        /// <summary>
        /// Returns one stored field of BIOS record iIndex of inv. Most members map to a same-named
        /// field ending in Support; exceptions are noted below. Members without a case return the
        /// empty string.
        /// </summary>
        private String QueryBIOSInfo(Inventory inv, EInventoryItem_BIOS i, int iIndex)
        {
            String retString = "";
            // The BIOS collection is indexed with the loop counter from QueryInventory, always in
            // range.
            InventoryInfo_BIOS tempBios = inv.BIOS[iIndex];

            switch (i)
            {
                // IDCODE returns the IDCode field.
                case EInventoryItem_BIOS.IDCODE:
                {

                    return tempBios.IDCode;

                    
                }

                case EInventoryItem_BIOS.MANUFACTURER:
                {
                    return tempBios.Manufacturer;
                   
                }

                case EInventoryItem_BIOS.NAME:
                {
                    return tempBios.Name;
                    
                }

                case EInventoryItem_BIOS.RELEASEDATE:
                {
                    return tempBios.ReleaseDate;
                   
                }

                case EInventoryItem_BIOS.STATUS:
                {
                    return tempBios.Status;
                   
                }

                case EInventoryItem_BIOS.VERSION:
                {
                    return tempBios.Version;
                   
                }

                case EInventoryItem_BIOS.PASSWORDSET:
                {
                    return tempBios.PasswordSet;
                   
                }

                case EInventoryItem_BIOS.ISASUPPORT:
                {
                    return tempBios.ISASupport;
                   
                }

                case EInventoryItem_BIOS.MCASUPPORT:
                {
                    return tempBios.MCASupport;
                   
                }

                case EInventoryItem_BIOS.EISASUPPORT:
                {
                    return tempBios.EISASupport;
                    
                }

                case EInventoryItem_BIOS.PCISUPPORT:
                {
                    return tempBios.PCISupport;
                   
                }

                case EInventoryItem_BIOS.PCMCIASUPPORT:
                {
                    return tempBios.PCMCIASupport;
                   
                }

                case EInventoryItem_BIOS.PNPSUPPORT:
                {
                    return tempBios.PNPSupport;
                    
                }

                case EInventoryItem_BIOS.APMSUPPORT:
                {
                    return tempBios.APMSupport;
                   
                }

                case EInventoryItem_BIOS.UPGRADABLE:
                {
                    return tempBios.Upgradable;
                    
                }

                // SHADOWING returns the ShadowingAllowed field.
                case EInventoryItem_BIOS.SHADOWING:
                {
                    return tempBios.ShadowingAllowed;
                   

                }

                case EInventoryItem_BIOS.VLVESASUPPORT:
                {
                    return tempBios.VLVESASupport;
                   
                }

                case EInventoryItem_BIOS.ESCDSUPPORT:
                {
                    return tempBios.ESCDSupport;
                   
                }

                case EInventoryItem_BIOS.CDBOOTSUPPORT:
                {
                    return tempBios.CDBootSupport;
                   
                    
                }

                case EInventoryItem_BIOS.SELECTABLEBOOTSUPPORT:
                {
                    return tempBios.SelectableBootSupport;
                   
                }

                case EInventoryItem_BIOS.ISROMSOCKETED:
                {
                    return tempBios.IsROMSocketed;
                    
                }

                case EInventoryItem_BIOS.PCMCIABOOTSUPPORT:
                {
                    return tempBios.PCMCIABootSupport;
                   
                }

                case EInventoryItem_BIOS.EDDSPECSUPPORT:
                {
                    return tempBios.EDDSpecSupport;
                    
                }

                case EInventoryItem_BIOS.FLOPPYNECSUPPORT:
                {
                    return tempBios.FloppyNECSupport;
                   
                }

                case EInventoryItem_BIOS.FLOPPYTOSHIBASUPPORT:
                {
                    return tempBios.FloppyToshibaSupport;
                 

                }

                case EInventoryItem_BIOS.FLOPPY360KSUPPORT:
                {
                    return tempBios.Floppy360kSupport;
                   
                }

                case EInventoryItem_BIOS.FLOPPY1200KSUPPORT:
                {
                    return tempBios.Floppy1200kSupport;
                    
                }

                case EInventoryItem_BIOS.FLOPPY720KSUPPORT:
                {
                    return tempBios.Floppy720kSupport;
                    
                }

                case EInventoryItem_BIOS.FLOPPY2880KSUPPORT:
                {
                    return tempBios.Floppy2880kSupport;
                  
                }

                // PRINTSCREEN returns PrintScreenSupport.
                case EInventoryItem_BIOS.PRINTSCREEN:
                {
                    return tempBios.PrintScreenSupport;
                   
                }

                case EInventoryItem_BIOS.KEYBOARDSUPPORT:
                {
                    return tempBios.KeyboardSupport;
                   
                }

                case EInventoryItem_BIOS.SERIALSUPPORT:
                {
                    return tempBios.SerialSupport;
                    
                }

                case EInventoryItem_BIOS.PRINTERSUPPORT:
                {
                    return tempBios.PrinterSupport;
                    
                }
                    
                case EInventoryItem_BIOS.CGAVIDEOSUPPORT:
                {
                    return tempBios.CGAVideoSupport;
                    
                }

                // NECPC98 returns the NECPC98 field, with no Support suffix.
                case EInventoryItem_BIOS.NECPC98:
                {
                    return tempBios.NECPC98;
                    
                }

                case EInventoryItem_BIOS.ACPISUPPORT:
                {
                    return tempBios.ACPISupport;
               
                }

                case EInventoryItem_BIOS.USBLEGACYSUPPORT:
                {
                    return tempBios.USBLegacySupport;
                  
                }

                case EInventoryItem_BIOS.AGPSUPPORT:
                {
                    return tempBios.AGPSupport;
                   
                }

                case EInventoryItem_BIOS.I20BOOTSUPPORT:
                {
                    return tempBios.I20BootSupport;
                    
                }

                case EInventoryItem_BIOS.LS120BOOTSUPPORT:
                {
                    return tempBios.LS120BootSupport;
                    
                }

                case EInventoryItem_BIOS.ATAPIZIPDRIVEBOOTSUPPORT:
                {
                    return tempBios.ATAPIZipDriveBootSupport;
                   
                }

                case EInventoryItem_BIOS.IEEE1394BOOTSUPPORT:
                {
                    return tempBios.IEEE1394BootSupport;
                   

                }

                case EInventoryItem_BIOS.SMARTBATTERYSUPPORT:
                {
                    return tempBios.SmartBatterySupport;
                    
                }

                // Members without a case fall through to the empty string.
                default:
                    break;
            }
            // Only reached for members not handled above.
            return retString;
        }





        /// <summary>
        /// Returns one stored field of optical drive iIndex of inv. The switch has no default, so
        /// any member without a case leaves it and returns the empty string.
        /// </summary>
        private String QueryCDROMInfo(Inventory inv, EInventoryItem_CDROM i, int iIndex)
        {
            String retString = "";
            // Fetched before the switch; iIndex is below CDROM.Count as ensured by QueryInventory.
            InventoryInfo_CDROM tempCDROM = inv.CDROM[iIndex];

            switch (i)
            {
                case EInventoryItem_CDROM.AVAILABILITY:
                {
                    return tempCDROM.Availability;
                   
                }

                case EInventoryItem_CDROM.DEVICEID:
                {
                    return tempCDROM.DeviceID;
                   
                }

                case EInventoryItem_CDROM.DRIVE:
                {
                    return tempCDROM.Drive;
                  
                }

                case EInventoryItem_CDROM.DRIVEINTEGRITY:
                {
                    return tempCDROM.DriveIntegrity;
                
                }

                case EInventoryItem_CDROM.MANUFACTURER:
                {
                    return tempCDROM.Manufacturer;
                  
                }

                case EInventoryItem_CDROM.MAXMEDIASIZE:
                {
                    return tempCDROM.MaxMediaSize;
                   
                }

                case EInventoryItem_CDROM.MEDIATYPE:
                {
                    return tempCDROM.MediaType;
                   
                }

                case EInventoryItem_CDROM.NAME:
                {
                    return tempCDROM.Name;
                    
                }

                case EInventoryItem_CDROM.SIZE:
                {
                    return tempCDROM.Size;
                    
                }

                case EInventoryItem_CDROM.STATUS:
                {
                    return tempCDROM.Status;
                    
                }

            }

            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of ComputerSystem record iIndex of inv. Members without a case
        /// return the empty string. Several members map to differently named fields, noted below.
        /// </summary>
        private String QueryComputerSystemInfo(Inventory inv, EInventoryItem_COMPUTERSYSTEM i, int iIndex)
        {
            String retString = "";
            // iIndex is below ComputerSystem.Count, as QueryInventory loops only that far.
            InventoryInfo_ComputerSystem tempSys = inv.ComputerSystem[iIndex];

            switch (i)
            {
                case EInventoryItem_COMPUTERSYSTEM.ADMINUSERS:
                {
                    return tempSys.AdminUsers;
                   
                }


                // BOOTUPSTATE returns the Bootup field.
                case EInventoryItem_COMPUTERSYSTEM.BOOTUPSTATE:
                {
                    return tempSys.Bootup;
                   

                }

                case EInventoryItem_COMPUTERSYSTEM.CONNECTEDNETWORKADAPTERS:
                {
                   return tempSys.ConnectedNetworkAdapters;
                   
                }

                case EInventoryItem_COMPUTERSYSTEM.DOMAIN:
                {
                    return tempSys.Domain;
                 
                }


                case EInventoryItem_COMPUTERSYSTEM.DOMAINROLE:
                {
                    return tempSys.DomainRole;
                    
                }

                // IRSUPPORTED returns InfraredSupport.
                case EInventoryItem_COMPUTERSYSTEM.IRSUPPORTED:
                {
                    return tempSys.InfraredSupport;
                   
                }

                case EInventoryItem_COMPUTERSYSTEM.LOGGEDINUSERS:
                {
                    return tempSys.LoggedInUsers;
                    

                }

                case EInventoryItem_COMPUTERSYSTEM.MANUFACTURER:
                {
                    return tempSys.Manufacturer;
                   
                }

                case EInventoryItem_COMPUTERSYSTEM.MODEL:
                {
                    return tempSys.Model;
                    
                }

                case EInventoryItem_COMPUTERSYSTEM.NAME:
                {
                    return tempSys.Name;
                  
                }

                case EInventoryItem_COMPUTERSYSTEM.NUMBEROFPROCESSORS:
                {
                    return tempSys.NumberOfProcessors;
                  
                }

                // POWERMGMNTSUPPORT returns PowerManagementSupport.
                case EInventoryItem_COMPUTERSYSTEM.POWERMGMNTSUPPORT:
                {
                    return tempSys.PowerManagementSupport;
                  
                }


                case EInventoryItem_COMPUTERSYSTEM.POWERSTATE:
                {
                    return tempSys.PowerState;
                   
                }

                case EInventoryItem_COMPUTERSYSTEM.POWERSUPPLYSTATE:
                {
                    return tempSys.PowerSupplyState;
            
                }

                case EInventoryItem_COMPUTERSYSTEM.STATUS:
                {
                    return tempSys.Status;
                    
                }

                case EInventoryItem_COMPUTERSYSTEM.SYSTEMTYPE:
                {
                    return tempSys.SystemType;
                    
                }

                case EInventoryItem_COMPUTERSYSTEM.THERMALSTATE:
                {
                    return tempSys.ThermalState;
                    
                }

                // The member TOTALPYSICALMEM returns TotalPhysicalMemory.
                case EInventoryItem_COMPUTERSYSTEM.TOTALPYSICALMEM:
                {
                    return tempSys.TotalPhysicalMemory;
                   
                }

                case EInventoryItem_COMPUTERSYSTEM.USERNAME:
                {
                    return tempSys.UserName;
                    
                }

                case EInventoryItem_COMPUTERSYSTEM.WAKEUPTYPE:
                {
                    return tempSys.WakeupType;
                    
                }

            }

            // Reached only for members without a case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of disk drive iIndex of inv. Values such as BYTES, MAXSIZE and
        /// FREESPACE are returned as stored text, so matching compares them as strings, not
        /// numbers: "500" does not equal "500.0". Members without a case return the empty string.
        /// </summary>
        private String QueryDiskDriveInfo(Inventory inv, EInventoryItem_DISKDRIVE i, int iIndex)
        {
            String retString = "";
            // In range because QueryInventory loops only to DiskDrive.Count.
            InventoryInfo_DiskDrive tempDrive = inv.DiskDrive[iIndex];

            switch (i)
            {
                case EInventoryItem_DISKDRIVE.AVAILABILITY:
                {
                    return tempDrive.Availability;
                  
                }

                case EInventoryItem_DISKDRIVE.BYTES:
                {
                    return tempDrive.Bytes;
                    
                }


                case EInventoryItem_DISKDRIVE.DEVICEID:
                {
                    return tempDrive.DeviceID;
                   

                }

                case EInventoryItem_DISKDRIVE.INDEX:
                {
                    return tempDrive.Index;
                    
                }

                case EInventoryItem_DISKDRIVE.INTERFACE:
                {
                    return tempDrive.Interface;
                   
                }

                case EInventoryItem_DISKDRIVE.MANUFACTURER:
                {
                    return tempDrive.Manufacturer;
                   
                }

                case EInventoryItem_DISKDRIVE.MAXSIZE:
                {
                    return tempDrive.MaxSize;
                    
                }


                case EInventoryItem_DISKDRIVE.MEDIATYPE:
                {
                    return tempDrive.MediaType;
                    
                }

                case EInventoryItem_DISKDRIVE.MODEL:
                {
                    return tempDrive.Model;
                    
                }

                case EInventoryItem_DISKDRIVE.NAME:
                {
                    return tempDrive.Name;
                    
                }

                case EInventoryItem_DISKDRIVE.STATUS:
                {
                    return tempDrive.Status;
                  
                }

                case EInventoryItem_DISKDRIVE.FREESPACE:
                {
                    return tempDrive.FreeSpace;
                  
                }

            }

            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of display iIndex of inv. HEIGHT, WIDTH, PIXELSX and PIXELSY
        /// are returned as stored text, so a sequence query for "1024" also matches "10240".
        /// Members without a case return the empty string.
        /// </summary>
        private String QueryDisplayInfo(Inventory inv, EInventoryItem_DISPLAY i, int iIndex)
        {
            String retString = "";
            // Index supplied by QueryInventory's loop, below Display.Count.
            InventoryInfo_Display tempDisplay = inv.Display[iIndex];

            switch (i)
            {
                case EInventoryItem_DISPLAY.AVAILABILITY:
                {
                    return tempDisplay.Availability;
                    
                }


                case EInventoryItem_DISPLAY.DEVICEID:
                {
                    return tempDisplay.DeviceID;
                  

                }

                case EInventoryItem_DISPLAY.DISPLAYTYPE:
                {
                    return tempDisplay.DisplayType;
                    
                }

                case EInventoryItem_DISPLAY.HEIGHT:
                {
                    return tempDisplay.Height;
                    
                }

                case EInventoryItem_DISPLAY.MANUFACTURER:
                {
                    return tempDisplay.Manufacturer;
                    
                }

                case EInventoryItem_DISPLAY.MONITORTYPE:
                {
                    return tempDisplay.MonitorType;
                    
                }

                case EInventoryItem_DISPLAY.NAME:
                {
                   return tempDisplay.Name;
                   
                }

                case EInventoryItem_DISPLAY.PIXELSX:
                {
                    return tempDisplay.PixelsX;
                    
                }

                case EInventoryItem_DISPLAY.PIXELSY:
                {
                    return tempDisplay.PixelsY;
                   
                }

                case EInventoryItem_DISPLAY.STATUS:
                {
                    return tempDisplay.Status;
                   

                }

                case EInventoryItem_DISPLAY.WIDTH:
                {
                    return tempDisplay.Width;
                    
                }

            }

            // Reached only for members with no case.
            return retString;
        }


        /// <summary>
        /// Returns one stored field of fan record iIndex of inv; members without a case return the
        /// empty string.
        /// </summary>
        private String QueryFanInfo(Inventory inv, EInventoryItem_FAN i, int iIndex)
        {
            String retString = "";
            InventoryInfo_Fan tempFan = inv.Fan[iIndex];

            switch (i)
            {
                case EInventoryItem_FAN.AVAILABILITY:
                {
                    return tempFan.Availability;
                    
                }


                case EInventoryItem_FAN.COOLING:
                {
                    return tempFan.Cooling;
                   
                }

                case EInventoryItem_FAN.DEVICEID:
                {
                    return tempFan.DeviceID;
                    
                }

                case EInventoryItem_FAN.NAME:
                {

                    return tempFan.Name;
                   
                }

                case EInventoryItem_FAN.PNPDEVICEID:
                {
                   return tempFan.PNPDeviceID;
                   
                }

                case EInventoryItem_FAN.STATUS:
                {
                    return tempFan.Status;
                   
                }

                // VARSPEED returns the VariableSpeed field.
                case EInventoryItem_FAN.VARSPEED:
                {
                    return  tempFan.VariableSpeed;
                   
                }
            }

            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of heat pipe record iIndex of inv; members without a case
        /// return the empty string.
        /// </summary>
        private String QueryHeatpipeInfo(Inventory inv, EInventoryItem_HEATPIPE i, int iIndex)
        {
            String retString = "";
            // iIndex is below HeatPipe.Count, as guaranteed by the caller's loop.
            InventoryInfo_HeatPipe tempPipe = inv.HeatPipe[iIndex];


            switch (i)
            {
                case EInventoryItem_HEATPIPE.AVAILABILITY:
                {
                    return tempPipe.Availability;
                    
                }


                case EInventoryItem_HEATPIPE.COOLING:
                {
                    return tempPipe.Cooling;
                   
                }

                case EInventoryItem_HEATPIPE.DEVICEID:
                {
                    return tempPipe.DeviceID;
                   

                }

                case EInventoryItem_HEATPIPE.NAME:
                {
                   return tempPipe.Name;
                   
                }

                case EInventoryItem_HEATPIPE.PNPDEVICEID:
                {
                   return tempPipe.PNPDeviceID;
                    
                }

                case EInventoryItem_HEATPIPE.STATUS:
                {
                    return tempPipe.Status;
                 
                }

            }

            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of IDE controller iIndex of inv; members without a case return
        /// the empty string.
        /// </summary>
        private String QueryIDEInfo(Inventory inv, EInventoryItem_IDECONTROLLER i, int iIndex)
        {
            String retString = "";
            InventoryInfo_IdeController tempIDE = inv.IdeController[iIndex];


            switch (i)
            {
                case EInventoryItem_IDECONTROLLER.AVAILABILITY:
                {
                    return tempIDE.Availability;
                  
                }


                case EInventoryItem_IDECONTROLLER.CAPTION:
                {
                   return tempIDE.Caption;
                   
                }

                case EInventoryItem_IDECONTROLLER.DEVICEID:
                {
                    return tempIDE.DeviceID;
                   

                }

                case EInventoryItem_IDECONTROLLER.MANUFACTURER:
                {
                    return tempIDE.Manufacturer;
                    
                }

                // MAXCONTROL returns MaxNumberControlled.
                case EInventoryItem_IDECONTROLLER.MAXCONTROL:
                {
                   return tempIDE.MaxNumberControlled;
                   
                }

                case EInventoryItem_IDECONTROLLER.NAME:
                {
                    return tempIDE.Name;
                    
                }

                // PROTOCOL returns ProtocolSupported.
                case EInventoryItem_IDECONTROLLER.PROTOCOL:
                {
                   return tempIDE.ProtocolSupported;
                   
                }

                case EInventoryItem_IDECONTROLLER.STATUS:
                {
                    return tempIDE.Status;
                    
                }

            }

            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of IEEE1394 controller iIndex of inv; members without a case
        /// return the empty string.
        /// </summary>
        private String QueryIEEE1394Info(Inventory inv, EInventoryItem_IEEE1394CONTROLLER i, int iIndex)
        {
        
            String retString = "";
            InventoryInfo_IEEE1394Controller tempController = inv.IEEE1394Controller[iIndex];


            switch (i)
            {
                case EInventoryItem_IEEE1394CONTROLLER.AVAILABILITY:
                {
                    return tempController.Availability;
                    
                }


                case EInventoryItem_IEEE1394CONTROLLER.DEVICEID:
                {
                    return tempController.DeviceID;
                    

                }

                case EInventoryItem_IEEE1394CONTROLLER.MANUFACTURER:
                {
                   return tempController.Manufacturer;
                  
                }

                case EInventoryItem_IEEE1394CONTROLLER.NAME:
                {
                    return tempController.Name;
                    
                }

                case EInventoryItem_IEEE1394CONTROLLER.STATUS:
                {
                    return tempController.Status;
                    
                }
            }
            // Reached only for members with no case.
            return retString;
        }


        /// <summary>
        /// Returns one stored field of infrared device iIndex of inv; members without a case return
        /// the empty string.
        /// </summary>
        private String QueryIRInfo(Inventory inv, EInventoryItem_IRDEVICE i, int iIndex)
        {
            String retString = "";
            InventoryInfo_IrDevice tempController = inv.IrDevice[iIndex];


            switch (i)
            {
                case EInventoryItem_IRDEVICE.AVAILABILITY:
                {
                    return tempController.Availability;
                  
                }


                case EInventoryItem_IRDEVICE.DEVICEID:
                {
                    return tempController.DeviceID;
                    

                }

                case EInventoryItem_IRDEVICE.MANUFACTURER:
                {
                    return tempController.Manufacturer;
                    
                }

                case EInventoryItem_IRDEVICE.NAME:
                {
                    return tempController.Name;
                    
                }

                case EInventoryItem_IRDEVICE.STATUS:
                {
                    return tempController.Status;
                    
                }
            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of keyboard iIndex of inv; members without a case return the
        /// empty string.
        /// </summary>
        private String QueryKeyboardInfo(Inventory inv, EInventoryItem_KEYBOARD i, int iIndex)
        {
            String retString = "";
            InventoryInfo_Keyboard tempKeyboard = inv.Keyboard[iIndex];


            switch (i)
            {
                case EInventoryItem_KEYBOARD.AVAILABILITY:
                {
                    return tempKeyboard.Availability;
                   
                }


                case EInventoryItem_KEYBOARD.DEVICEID:
                {
                    return tempKeyboard.DeviceID;
                    

                }

                case EInventoryItem_KEYBOARD.LAYOUT:
                {
                    return tempKeyboard.Layout;
                    
                }

                case EInventoryItem_KEYBOARD.NAME:
                {
                    return tempKeyboard.Name;
                   
                }

                // NUMFUNCKEYS returns NumberOfFunctionKeys.
                case EInventoryItem_KEYBOARD.NUMFUNCKEYS:
                {
                    return tempKeyboard.NumberOfFunctionKeys;
                   
                }

                case EInventoryItem_KEYBOARD.STATUS:
                {
                    return tempKeyboard.Status;
                
                }
            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of memory entry iIndex from inv.MemoryBank. CAPACITY and SPEED
        /// come back as stored text and are compared as strings by the match methods. Members
        /// without a case return the empty string.
        /// </summary>
        private String QueryMemoryInfo(Inventory inv, EInventoryItem_MEMORY i, int iIndex)
        {
            String retString = "";
            InventoryInfo_Memory tempMemory = inv.MemoryBank[iIndex];


            switch (i)
            {
                case EInventoryItem_MEMORY.CAPACITY:
                {
                    return tempMemory.Capacity;
                   
                }


                case EInventoryItem_MEMORY.FORMFACTOR:
                {
                    return tempMemory.FormFactor;
                  

                }

                case EInventoryItem_MEMORY.HOTSWAPABLE:
                {
                    return tempMemory.HotSwapable;
                    
                }

                case EInventoryItem_MEMORY.LABEL:
                {
                   return tempMemory.Label;
                    
                }

                case EInventoryItem_MEMORY.MANUFACTURER:
                {
                   return tempMemory.Manufacturer;
                    
                }

                case EInventoryItem_MEMORY.MODEL:
                {
                   return tempMemory.Model;
                  
                }

                case EInventoryItem_MEMORY.NAME:
                {
                   return tempMemory.Name;
                    
                }

                case EInventoryItem_MEMORY.SERIAL:
                {
                    return tempMemory.Serial;
                    
                }

                case EInventoryItem_MEMORY.SPEED:
                {
                   return tempMemory.Speed;
                  

                }

                // TYPE returns the MemoryType field.
                case EInventoryItem_MEMORY.TYPE:
                {
                   return tempMemory.MemoryType;
                    
                }
            }
            // Reached only for members with no case.
            return retString;
        }


        /// <summary>
        /// Returns one stored field of network adapter iIndex of inv. Several members map to fields
        /// with other names, noted below. Multi-valued data such as addresses is returned in
        /// whatever single-string form the inventory stored, so a sequence query is the way to find
        /// one address among several. Members without a case return the empty string.
        /// </summary>
        private String QueryNetworkAdapterInfo(Inventory inv, EInventoryItem_NETWORKADAPTER i, int iIndex)
        {
            String retString = "";
            InventoryInfo_NetworkAdapter tempNetAdapter = inv.NetworkAdapter[iIndex];


            switch (i)
            {
                case EInventoryItem_NETWORKADAPTER.AVAILABILITY:
                {
                    return tempNetAdapter.Availability;
                   
                }


                case EInventoryItem_NETWORKADAPTER.CAPTION:
                {
                   return tempNetAdapter.Caption;
                   

                }

                case EInventoryItem_NETWORKADAPTER.DATABASEPATH:
                {
                    return tempNetAdapter.DatabasePath;
                   
                }

                // DEFAULTGATEWAY returns DefaultIPGateways.
                case EInventoryItem_NETWORKADAPTER.DEFAULTGATEWAY:
                {
                    return tempNetAdapter.DefaultIPGateways;
                    
                }

                case EInventoryItem_NETWORKADAPTER.DESCRIPTION:
                {
                    return tempNetAdapter.Description;
                   
                }

                case EInventoryItem_NETWORKADAPTER.DEVICEID:
                {
                    return tempNetAdapter.DeviceID;
                    
                }

                case EInventoryItem_NETWORKADAPTER.DHCPENABLED:
                {
                    return tempNetAdapter.DHCPEnabled;
                   
                }

                case EInventoryItem_NETWORKADAPTER.DHCPLEASEEXPIRES:
                {
                   return tempNetAdapter.DHCPLeaseExpires;
                    
                }

                case EInventoryItem_NETWORKADAPTER.DHCPLEASEOBTAINED:
                {
                    return tempNetAdapter.DHCPLeaseObtained;
                    
                }

                    case EInventoryItem_NETWORKADAPTER.DHCPSERVER:
                {
                    return tempNetAdapter.DHCPServer;
                    
                }

                    case EInventoryItem_NETWORKADAPTER.DNSDOMAIN:
                {
                   return tempNetAdapter.DNSDomain;
                    
                }

                    case EInventoryItem_NETWORKADAPTER.DNSENABLEDFORWINSRESOLUTION:
                {
                    return tempNetAdapter.DNSEnabledForWINSResolution;

                }

                    case EInventoryItem_NETWORKADAPTER.DNSHOSTNAME:
                {
                    return tempNetAdapter.DNSHostName;
                 
                }

                    case EInventoryItem_NETWORKADAPTER.DNSADDRESSES:
                {
                    return tempNetAdapter.DNSAddresses;
                  
                }

                    case EInventoryItem_NETWORKADAPTER.IPADDRESS:
                {
                    return tempNetAdapter.IPAddress;
                   
                }

                    case EInventoryItem_NETWORKADAPTER.IPENABLED:
                {
                    return tempNetAdapter.IPEnabled;
                    
                }

                    // IPFILTERENABLED returns IPFilterSecurityEnabled.
                    case EInventoryItem_NETWORKADAPTER.IPFILTERENABLED:
                {
                    return tempNetAdapter.IPFilterSecurityEnabled;
                    
                }

                    // IPPORTENABLED returns IPPortSecurityEnabled.
                    case EInventoryItem_NETWORKADAPTER.IPPORTENABLED:
                {
                   return tempNetAdapter.IPPortSecurityEnabled;
                  
                }

                    case EInventoryItem_NETWORKADAPTER.IPSUBNET:
                {
                    return tempNetAdapter.IPSubnet;
                 
                }

                case EInventoryItem_NETWORKADAPTER.IPXENABLED:
                {
                    return  tempNetAdapter.IPXEnabled;
                  
                }

                case EInventoryItem_NETWORKADAPTER.MACADDRESS:
                {
                    return tempNetAdapter.MACAddress;
                   
                }

                    case EInventoryItem_NETWORKADAPTER.MANUFACTURER:
                {
                    return tempNetAdapter.Manufacturer;
                    
                }

                    case EInventoryItem_NETWORKADAPTER.MAXSPEED:
                {
                    return tempNetAdapter.MaxSpeed;
                    
                }

                    case EInventoryItem_NETWORKADAPTER.NAME:
                {
                    return tempNetAdapter.Name;
                    
                }

                    // NETCONID returns NetConnectionID and NETCONSTATUS below returns
                    // NetConnectionStatus.
                    case EInventoryItem_NETWORKADAPTER.NETCONID:
                {
                    return tempNetAdapter.NetConnectionID;
                    
                }

                    case EInventoryItem_NETWORKADAPTER.NETCONSTATUS:
                {
                    return tempNetAdapter.NetConnectionStatus;

                }

                    case EInventoryItem_NETWORKADAPTER.SERVICENAME:
                {
                    return tempNetAdapter.ServiceName;

                }

                    case EInventoryItem_NETWORKADAPTER.SPEED:
                {
                    return tempNetAdapter.Speed;

                }

                    case EInventoryItem_NETWORKADAPTER.STATUS:
                {
                   return tempNetAdapter.Status;

                }

                    case EInventoryItem_NETWORKADAPTER.TCPIPNETBIOSOPTION:
                {
                    return tempNetAdapter.TcpipNetbiosOptions;
                   
                }

                    case EInventoryItem_NETWORKADAPTER.TCPNUMBEROFCONNECTIONS:
                {
                    return tempNetAdapter.TcpNumberOfConnections;
                    
                }

                    case EInventoryItem_NETWORKADAPTER.TYPE:
                {
                   return tempNetAdapter.Type;
                    
                }

                    // The USEZEROCONFIGURATION member returns the IPUseZeroBroadcast field.
                    case EInventoryItem_NETWORKADAPTER.USEZEROCONFIGURATION:
                {
                    return tempNetAdapter.IPUseZeroBroadcast;
                   
                }

                    // WINSENABLELMHOSTLOOKUP returns WINSEnableLMHostsLookup.
                    case EInventoryItem_NETWORKADAPTER.WINSENABLELMHOSTLOOKUP:
                {
                    return tempNetAdapter.WINSEnableLMHostsLookup;
                    
                }

                    case EInventoryItem_NETWORKADAPTER.WINSPRIMARYSERVER:
                {
                    return tempNetAdapter.WINSPrimaryServer;
                    
                }

                    case EInventoryItem_NETWORKADAPTER.WINSSECONDARYSERVER:
                {
                    return tempNetAdapter.WINSSecondaryServer;
    
                }
            }
            
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of operating system record iIndex of inv. Memory and process
        /// counts come back as stored text and are compared as strings. Members without a case
        /// return the empty string.
        /// </summary>
        private String QueryOSInfo(Inventory inv, EInventoryItem_OS i, int iIndex)
        {
            String retString = "";
            InventoryInfo_OS tempOS = inv.OperatingSystem[iIndex];


            switch (i)
            {
                case EInventoryItem_OS.ANTIVIRUSES:
                {
                    return tempOS.AntiViruses;
                
                }


                case EInventoryItem_OS.BOOTDEVICE:
                {
                    return tempOS.BootDevice;
                   

                }

                case EInventoryItem_OS.BUILDNUMBER:
                {
                    return tempOS.BuildNumber;
                   
                }

                case EInventoryItem_OS.BUILDTYPE:
                {
                   return tempOS.BuildType;
                   
                }

                case EInventoryItem_OS.CACHEDPASSWORDSSTATUS:
                {
                   return tempOS.CachedPasswordsStatus;
                   
                }

                case EInventoryItem_OS.CAPTION:
                {
                   return tempOS.Caption;
                 
                }

                case EInventoryItem_OS.CODESET:
                {
                   return tempOS.CodeSet;
                   
                }

                case EInventoryItem_OS.COUNTRYCODE:
                {
                   return tempOS.CountryCode;

                }

                case EInventoryItem_OS.DATETIME:
                {
                    return tempOS.DateTime;

                }

            case EInventoryItem_OS.DISTRIBUTED:
                {
                    return tempOS.Distributed;

                }

                case EInventoryItem_OS.FIREWALLSTATUS:
                {
                    return tempOS.FirewallStatus;

                }

                // FOREGROUNDAPPBOOST returns ForegroundApplicationBoost.
                case EInventoryItem_OS.FOREGROUNDAPPBOOST:
                {
                    return tempOS.ForegroundApplicationBoost;

                }

                case EInventoryItem_OS.FREEPHYSICALMEMORY:
                {
                   return tempOS.FreePhysicalMemory;

                }

                case EInventoryItem_OS.FREEVIRTUALMEMORY:
                {
                   return tempOS.FreeVirtualMemory;
                   
                }

                // LASTBOOT returns LastBootTime.
                case EInventoryItem_OS.LASTBOOT:
                {
                   return tempOS.LastBootTime;
                   
                }

                case EInventoryItem_OS.LOCALE:
                {
                    return tempOS.Locale;
                 
                }

                case EInventoryItem_OS.MANUFACTURER:
                {
                   return tempOS.Manufacturer;
     
                }

                // MAXPROCESSES returns MaximumNumberOfProcesses.
                case EInventoryItem_OS.MAXPROCESSES:
                {
                    return tempOS.MaximumNumberOfProcesses;
                    
                }

                case EInventoryItem_OS.NAME:
                {
                    return tempOS.Name;
                  

                }

                case EInventoryItem_OS.NUMBEROFLICENSEDUSERS:
                {
                   return tempOS.NumberOfLicensedUsers;
                   
                }

                case EInventoryItem_OS.NUMBEROFPROCESSES:
                {
                   return tempOS.NumberOfProcesses;
                    
                }

                case EInventoryItem_OS.NUMBEROFUSERS:
                {
                    return tempOS.NumberOfUsers;

                }

                // ORGANIZATION returns the Organisation field.
                case EInventoryItem_OS.ORGANIZATION:
                {
                    return tempOS.Organisation;

                }

                case EInventoryItem_OS.OSLANGUAGE:
                {
                    return tempOS.OSLanguage;

                }

                case EInventoryItem_OS.OSSUITE:
                {
                   return tempOS.OSSuite;
                   

                }

                case EInventoryItem_OS.OSTYPE:
                {
                   

                    return tempOS.OSType;
                    

                }

                // REGUSER returns RegisteredUser.
                case EInventoryItem_OS.REGUSER:
                {
                   return tempOS.RegisteredUser;
                    

                }

                case EInventoryItem_OS.REMOTEDESKTOPSTATUS:
                {
                    return tempOS.RemoteDesktopStatus;
                    

                }

                case EInventoryItem_OS.SERIALNUMBER:
                {
                    return tempOS.SerialNumber;
                   

                }

                // SERVICEPACKMAJOR and SERVICEPACKMINOR return the ServicePackMajorVersion and
                // ServicePackMinorVersion fields.
                case EInventoryItem_OS.SERVICEPACKMAJOR:
                {
                    return tempOS.ServicePackMajorVersion;
                  

                }

                case EInventoryItem_OS.SERVICEPACKMINOR:
                {
                   return tempOS.ServicePackMinorVersion;
                   

                }

                case EInventoryItem_OS.STATUS:
                {
                    return tempOS.Status;
                    
                }

                case EInventoryItem_OS.SYSTEMDEVICE:
                {
                    return tempOS.SystemDevice;
                    

                }

                case EInventoryItem_OS.SYSTEMDIRECTORY:
                {
                    return tempOS.SystemDirectory;
                

                }

                // TIMEZONE returns CurrentTimeZone.
                case EInventoryItem_OS.TIMEZONE:
                {
                   return tempOS.CurrentTimeZone;
                   

                }

                case EInventoryItem_OS.VERSION:
                {
                   return tempOS.Version;
                   
                }

                case EInventoryItem_OS.WINDOWSDIRECTORY:
                {
                    return tempOS.WindowsDirectory;

                }
            }

            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of parallel port iIndex of inv; members without a case return
        /// the empty string.
        /// </summary>
        private String QueryParallelPortInfo(Inventory inv, EInventoryItem_PARALLELPORT i, int iIndex)
        {
            String retString = "";
            InventoryInfo_ParallelPort tempPort = inv.ParallelPort[iIndex];


            switch (i)
            {
                case EInventoryItem_PARALLELPORT.AVAILABILITY:
                {
                    return tempPort.Availability;

                }

                case EInventoryItem_PARALLELPORT.DEVICEID:
                {
                    return tempPort.DeviceID;
                   

                }

                case EInventoryItem_PARALLELPORT.NAME:
                {
                    return tempPort.Name;
                  

                }

                case EInventoryItem_PARALLELPORT.STATUS:
                {
                   

                    return tempPort.Status;
                    }

            }
            // Reached only for members with no case.
            return retString;
        }


        /// <summary>
        /// Returns one stored field of PCMCIA controller iIndex of inv; members without a case
        /// return the empty string.
        /// </summary>
        private String QueryPCMCIAInfo(Inventory inv, EInventoryItem_PCMCIA i, int iIndex)
        {
            String retString = "";
            InventoryInfo_PcmciaController tempController = inv.PcmciaController[iIndex];


            switch (i)
            {
                case EInventoryItem_PCMCIA.AVAILABILITY:
                {
                    return tempController.Availability;
                 

                }

                case EInventoryItem_PCMCIA.DEVICEID:
                {
                    return tempController.DeviceID;
                  

                }

                case EInventoryItem_PCMCIA.MANUFACTURER:
                {
                   return tempController.Manufacturer;
                  

                }

                case EInventoryItem_PCMCIA.NAME:
                {
                    return tempController.Name;
                  

                }

                case EInventoryItem_PCMCIA.STATUS:
                {
                    return tempController.Status;
                 

                }
            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of pointing device iIndex of inv; members without a case return
        /// the empty string.
        /// </summary>
        private String QueryPointingDeviceInfo(Inventory inv, EInventoryItem_POINTINGDEVICE i, int iIndex)
        {
            String retString = "";
            InventoryInfo_PointingDevice tempController = inv.PointingDevice[iIndex];


            switch (i)
            {
                case EInventoryItem_POINTINGDEVICE.AVAILABILITY:
                {
                    return tempController.Availability;
                  

                }

                case EInventoryItem_POINTINGDEVICE.DEVICEID:
                {
                    return tempController.DeviceID;
                   

                }

                case EInventoryItem_POINTINGDEVICE.DEVICEINTERFACE:
                {
                   return tempController.DeviceInterface;
                 

                }

                case EInventoryItem_POINTINGDEVICE.HARDWARETYPE:
                {
                    return tempController.HardwareType;
                   

                }

                case EInventoryItem_POINTINGDEVICE.MANUFACTURER:
                {
                   return tempController.Manufacturer;
                   

                }

                case EInventoryItem_POINTINGDEVICE.NAME:
                {
                    return tempController.Name;
                   

                }

                case EInventoryItem_POINTINGDEVICE.NUMBEROFBUTTONS:
                {
                   return tempController.NumberOfButtons;
                  

                }

                case EInventoryItem_POINTINGDEVICE.RESOLUTION:
                {
                    return tempController.Resolution;
               

                }

                case EInventoryItem_POINTINGDEVICE.SAMPLERATE:
                {
                   return tempController.SampleRate;
                   

                }

                case EInventoryItem_POINTINGDEVICE.STATUS:
                {
                    return tempController.Status;
                

                }

                // TYPE returns the PointingType field.
                case EInventoryItem_POINTINGDEVICE.TYPE:
                {
                   return tempController.PointingType;
                  

                }
            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of portable battery iIndex of inv, read from a collection
        /// separate from inv.Battery. Members without a case return the empty string.
        /// </summary>
        private String QueryPortableBatteryInfo(Inventory inv, EInventoryItem_PORTABLEBATTERY i, int iIndex)
        {
            String retString = "";
            InventoryInfo_PortableBattery tempBattery = inv.PortableBattery[iIndex];


            switch (i)
            {
                case EInventoryItem_PORTABLEBATTERY.AVAILABILITY:
                {
                    return tempBattery.Availability;
                    }

                case EInventoryItem_PORTABLEBATTERY.CHEMISTRY:
                {
                    return tempBattery.Chemistry;
                    

                }

                case EInventoryItem_PORTABLEBATTERY.DESIGNCAPACITY:
                {
                    return tempBattery.DesignCapacity;
                   

                }

                case EInventoryItem_PORTABLEBATTERY.DESIGNVOLTAGE:
                {
                   return tempBattery.DesignVoltage;
                   

                }

                case EInventoryItem_PORTABLEBATTERY.DEVICEID:
                {
                    return tempBattery.DeviceID;
                 

                }

                case EInventoryItem_PORTABLEBATTERY.ESTIMATEDCHARGEREMAINING:
                {
                    return tempBattery.EstimatedChargeRemaining;
           

                }

                case EInventoryItem_PORTABLEBATTERY.ESTIMATEDRUNTIME:
                {
                   return tempBattery.EstimatedRunTime;
                   

                }

                case EInventoryItem_PORTABLEBATTERY.EXPECTEDLIFE:
                {
                    return tempBattery.ExpectedLife;
             

                }

                case EInventoryItem_PORTABLEBATTERY.FULLCHARGECAPACITY:
                {
                   return tempBattery.FullChargeCapacity;
              

                }

                case EInventoryItem_PORTABLEBATTERY.MANUFACTURER:
                {
                   return tempBattery.Manufacturer;
             

                }

                case EInventoryItem_PORTABLEBATTERY.MAXRECHARGETIME:
                {
                    return tempBattery.MaxRechargeTime;
                   

                }

                case EInventoryItem_PORTABLEBATTERY.NAME:
                {
                   return tempBattery.Name;
                   

                }


                    // STATUS returns BatteryStatus.
                    case EInventoryItem_PORTABLEBATTERY.STATUS:
                {
                   
                    return tempBattery.BatteryStatus;
                   

                }

                case EInventoryItem_PORTABLEBATTERY.TIMEONBATTERY:
                {
                  
                    return tempBattery.TimeOnBattery;
                   
                }

                case EInventoryItem_PORTABLEBATTERY.TIMETOFULLCHARGE:
                {
                    
                    return tempBattery.TimeToFullCharge;
                    

                }
            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of port connector iIndex of inv; members without a case return
        /// the empty string.
        /// </summary>
        private String QueryPortConnectorInfo(Inventory inv, EInventoryItem_PORTCONNECTOR i, int iIndex)
        {
            String retString = "";
            InventoryInfo_PortConnector tempPort = inv.PortConnector[iIndex];


            switch (i)
            {
                // INTERNALREFERENCEDESIGNATOR returns the IntRefDes field.
                case EInventoryItem_PORTCONNECTOR.INTERNALREFERENCEDESIGNATOR:
                {
                    return tempPort.IntRefDes;
                   

                }

                case EInventoryItem_PORTCONNECTOR.NAME:
                {
                    return tempPort.Name;
                    

                }

                case EInventoryItem_PORTCONNECTOR.POWEREDON:
                {
                    return tempPort.PoweredOn;
                   

                }

                case EInventoryItem_PORTCONNECTOR.STATUS:
                {
                    return tempPort.Status;
                  

                }
            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of modem iIndex of inv.POTSModem; members without a case return
        /// the empty string.
        /// </summary>
        private String QueryPOTSInfo(Inventory inv, EInventoryItem_POTSMODEM i, int iIndex)
        {
            String retString = "";
            InventoryInfo_POTSModem tempModem = inv.POTSModem[iIndex];


            switch (i)
            {
                case EInventoryItem_POTSMODEM.ANSWERMODE:
                {
                    return tempModem.AnswerMode;
                   

                }

                case EInventoryItem_POTSMODEM.ATTACHEDTO:
                {
                    
                    return tempModem.AttachedTo;
                    

                }

                case EInventoryItem_POTSMODEM.AVAILABILITY:
                {
                    return tempModem.Availability;
                    

                }

                case EInventoryItem_POTSMODEM.DEVICEID:
                {
                   return tempModem.DeviceID;
                   

                }

                case EInventoryItem_POTSMODEM.DEVICETYPE:
                {
                    return tempModem.DeviceType;
                   

                }

                case EInventoryItem_POTSMODEM.DIALTYPE:
                {
                   return tempModem.DialType;
                  

                }

                // DRIVERDATE and TIMEOFLASTRESET are returned as stored text, so they match only
                // on identical formatting.
                case EInventoryItem_POTSMODEM.DRIVERDATE:
                {
                    
                    return tempModem.DriverDate;
                    

                }

                case EInventoryItem_POTSMODEM.MODEL:
                {
                   return tempModem.Model;
                  

                }

                case EInventoryItem_POTSMODEM.MODEMINFPATH:
                {
                   return tempModem.ModemInfPath;
                    

                }

                case EInventoryItem_POTSMODEM.PORTSUBCLASS:
                {
                    return tempModem.PortSubClass;
                    

                }

                case EInventoryItem_POTSMODEM.PREFIX:
                {
                    return tempModem.Prefix;
                  

                }

                case EInventoryItem_POTSMODEM.PROVIDERNAME:
                {
                    return tempModem.ProviderName;
                    

                }

                case EInventoryItem_POTSMODEM.RINGSBEFOREANSWER:
                {
                    return tempModem.RingsBeforeAnswer;
                    

                }

                case EInventoryItem_POTSMODEM.STATUS:
                {
                    return tempModem.Status;
                    

                }

                case EInventoryItem_POTSMODEM.STRINGFORMAT:
                {
                    return tempModem.StringFormat;
                    

                }

                case EInventoryItem_POTSMODEM.SUPPORTSCALLBACK:
                {
                    return tempModem.SupportsCallback;
                    

                }

                case EInventoryItem_POTSMODEM.TIMEOFLASTRESET:
                {
                    
                    return tempModem.TimeOfLastReset;
                    
                }
            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of printer iIndex of inv, from flag fields such as Shared or
        /// Local to text fields like DriverName. Members without a case return the empty string.
        /// </summary>
        private String QueryPrinterInfo(Inventory inv, EInventoryItem_PRINTER i, int iIndex)
        {

            String retString = "";
            InventoryInfo_Printer tempPrinter = inv.Printer[iIndex];


            switch (i)
            {
                case EInventoryItem_PRINTER.QUEUED:
                {
                    return tempPrinter.Queued;
                  

                }

                // SENTDIRECT returns the Direct field.
                case EInventoryItem_PRINTER.SENTDIRECT:
                {
                    return tempPrinter.Direct;

                }

                // DEFAULTPRINTER returns the Default field.
                case EInventoryItem_PRINTER.DEFAULTPRINTER:
                {
                    return tempPrinter.Default;

                }

                case EInventoryItem_PRINTER.SHARED:
                {
                    return tempPrinter.Shared;

                }

                case EInventoryItem_PRINTER.HIDDEN:
                {
                    return tempPrinter.Hidden;

                }

                case EInventoryItem_PRINTER.LOCAL:
                {
                    return tempPrinter.Local;

                }


                case EInventoryItem_PRINTER.ENABLEDEVQ:
                {
                    return tempPrinter.EnableDevQ;

                }

                case EInventoryItem_PRINTER.KEEPPRINTEDJOBS:
                {
                    return tempPrinter.KeepPrintedJobs;

                }

                case EInventoryItem_PRINTER.DOCOMPLETEFIRST:
                {
                    return tempPrinter.DoCompleteFirst;

                }

                case EInventoryItem_PRINTER.WORKOFFLINE:
                {
                    return tempPrinter.WorkOffline;

                }

                case EInventoryItem_PRINTER.ENABLEBIDI:
                {
                    return tempPrinter.EnableBIDI;

                }

                case EInventoryItem_PRINTER.RAWONLY:
                {
                    return tempPrinter.RawOnly;

                }

                case EInventoryItem_PRINTER.PUBLISHED:
                {
                    return tempPrinter.Published;

                }


                case EInventoryItem_PRINTER.AVAILABILITY:
                {
                    return tempPrinter.Availability;
                }

                case EInventoryItem_PRINTER.COLLATE:
                {
                    return tempPrinter.Collate;
                  

                }

                case EInventoryItem_PRINTER.COLOUR:
                {
                   return tempPrinter.Colour;
                 

                }

                case EInventoryItem_PRINTER.DEVICEID:
                {
                    return tempPrinter.DeviceID;
               

                }

                case EInventoryItem_PRINTER.DRIVERNAME:
                {
                    return tempPrinter.DriverName;
                  

                }

                case EInventoryItem_PRINTER.DRIVERVERSION:
                {
                   return tempPrinter.DriverVersion;
            

                }

                case EInventoryItem_PRINTER.DUPLEX:
                {
                    return tempPrinter.Duplex;
               

                }

                case EInventoryItem_PRINTER.HORIZONTALRESOLUTION:
                {
                  return tempPrinter.HorizontalResolution;
                

                }

                case EInventoryItem_PRINTER.ICMINTENT:
                {
                    return tempPrinter.ICMIntent;
                  

                }

                case EInventoryItem_PRINTER.ICMMETHOD:
                {
                    return tempPrinter.ICMMethod;
             

                }

                case EInventoryItem_PRINTER.MEDIATYPE:
                {
                    return tempPrinter.MediaType;
                  

                }

                case EInventoryItem_PRINTER.NAME:
                {
                    return tempPrinter.Name;
                  

                }

                case EInventoryItem_PRINTER.NETWORK:
                {
                   return tempPrinter.Network;
               

                }

                case EInventoryItem_PRINTER.ORIENTATION:
                {
                   return tempPrinter.Orientation;
                  

                }

                case EInventoryItem_PRINTER.PAPERSIZE:
                {
                    return tempPrinter.PaperSize;
                   

                }

                case EInventoryItem_PRINTER.PORTNAME:
                {
                    return tempPrinter.PortName;
              

                }

                case EInventoryItem_PRINTER.PRINTERSTATUS:
                {
                    return tempPrinter.PrinterStatus;
                   

                }

                case EInventoryItem_PRINTER.PRINTPROCESSOR:
                {
                   return tempPrinter.PrintProcessor;
             

                }

                case EInventoryItem_PRINTER.SCALE:
                {
                    return tempPrinter.Scale;
                 

                }

                case EInventoryItem_PRINTER.SERVERNAME:
                {
                    return tempPrinter.ServerName;
                    

                }

                case EInventoryItem_PRINTER.TRUETYPEOPTION:
                {
                    return tempPrinter.TrueTypeOption;
                  

                }

                case EInventoryItem_PRINTER.VERTICALRESOLUTION:
                    {
                        return tempPrinter.VerticalResolution;
                    }


            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of processor iIndex of inv; members without a case return the
        /// empty string. Clock speeds and voltage come back as stored text.
        /// </summary>
        private String QueryProcessorInfo(Inventory inv, EInventoryItem_PROCESSOR i, int iIndex)
        {
            String retString = "";
            InventoryInfo_Processor tempProcessor = inv.Processor[iIndex];


            switch (i)
            {
                case EInventoryItem_PROCESSOR.ARCHITECTURE:
                {
                    return tempProcessor.Architecture;
                   
               
                }

                case EInventoryItem_PROCESSOR.AVAILABILITY:
                {
                    return tempProcessor.Availability;
                    

                }

                case EInventoryItem_PROCESSOR.CAPTION:
                {
                   return tempProcessor.Caption;
                   

                }

                // CPUSTATUS returns CpuStatus.
                case EInventoryItem_PROCESSOR.CPUSTATUS:
                {
                    return tempProcessor.CpuStatus;
                    
                }

                case EInventoryItem_PROCESSOR.CURRENTCLOCKSPEED:
                {
                   return tempProcessor.CurrentClockSpeed;
                   

                }

                case EInventoryItem_PROCESSOR.CURRENTVOLTAGE:
                {
                   return tempProcessor.CurrentVoltage;
                    

                }

                case EInventoryItem_PROCESSOR.DEVICEID:
                {
                    return tempProcessor.DeviceID;
                   

                }

                case EInventoryItem_PROCESSOR.FAMILY:
                {
                    return  tempProcessor.Family;
                    }

                case EInventoryItem_PROCESSOR.MANUFACTURER:
                {
                   return tempProcessor.Manufacturer;
                    
                }

                case EInventoryItem_PROCESSOR.MAXCLOCKSPEED:
                {
                   return tempProcessor.MaxClockSpeed;
                   

                }

                case EInventoryItem_PROCESSOR.NAME:
                {
                   return tempProcessor.Name;
                    
                }

                case EInventoryItem_PROCESSOR.PROCESSORID:
                {
                    return tempProcessor.ProcessorId;
                  

                }

                case EInventoryItem_PROCESSOR.PROCESSORTYPE:
                {
                    return tempProcessor.ProcessorType;
                  

                }

                case EInventoryItem_PROCESSOR.REVISION:
                {
                    return tempProcessor.Revision;
                    

                }

                case EInventoryItem_PROCESSOR.ROLE:
                {
                    return tempProcessor.Role;
                  

                }

                case EInventoryItem_PROCESSOR.SOCKETDESIGNATION:
                {
                    return tempProcessor.SocketDesignation;
                  

                }

                case EInventoryItem_PROCESSOR.STATUS:
                {
                    return tempProcessor.Status;
                  

                }

                case EInventoryItem_PROCESSOR.VERSION:
                {
                    return tempProcessor.Version;
                   

                }
            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Builds one composite string for product iIndex of inv. The member parameter is not read,
        /// so every member yields the same text. The layout is six "key=value" segments joined by
        /// \x01 in a fixed order: name, vendor, version, installdate, installlocation,
        /// uninstallstring. The four match and avoid methods pick segments by position 0 to 5.
        /// FINDALL results for PRODUCT therefore list whole composite strings.
        /// </summary>
        private String QueryProductInfo(Inventory inv, EInventoryItem_PRODUCT i, int iIndex)
        {
      
            // In range because QueryInventory loops only to Product.Count.
            InventoryInfo_Product tempProduct = inv.Product[iIndex];




            // Example: name "Foo", vendor "Acme", version "2.1" gives
            // "name=Foo\x01vendor=Acme\x01version=2.1\x01installdate=…", ending with
            // "uninstallstring=…" and no trailing separator. A null field concatenates as empty
            // text, giving e.g. "vendor=" whose extracted value is "".
            return   ("name=" + tempProduct.Name + "\x01" + 
                "vendor=" + tempProduct.Vendor + "\x01" + 
                "version=" + tempProduct.Version + "\x01" + 
                "installdate=" + tempProduct.InstallDate + "\x01" +
                "installlocation=" + tempProduct.InstallLocation + "\x01" +
                "uninstallstring=" + tempProduct.UninstallString);


        }

        /// <summary>
        /// Returns one stored field of refrigeration record iIndex of inv; members without a case
        /// return the empty string.
        /// </summary>
        private String QueryRefrigerationInfo(Inventory inv, EInventoryItem_REFRIGERATION i, int iIndex)
        {
            String retString = "";
            InventoryInfo_Refrigeration tempRefrigeration = inv.Refrigeration[iIndex];


            switch (i)
            {
                case EInventoryItem_REFRIGERATION.ACTIVECOOLING:
                {
                    return tempRefrigeration.ActiveCooling;
                  

                }

                case EInventoryItem_REFRIGERATION.AVAILABILITY:
                {
                    return tempRefrigeration.Availability;
                  

                }

                case EInventoryItem_REFRIGERATION.DEVICEID:
                {
                   return tempRefrigeration.DeviceID;
                  

                }

                case EInventoryItem_REFRIGERATION.NAME:
                {
                    return tempRefrigeration.Name;
                   

                }

                case EInventoryItem_REFRIGERATION.PNPDEVICEID:
                {
                    return tempRefrigeration.PNPDeviceID;
                  

                }

                case EInventoryItem_REFRIGERATION.STATUS:
                {
                   return tempRefrigeration.Status;
                   

                }
            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of SCSI controller iIndex of inv; members without a case return
        /// the empty string.
        /// </summary>
        private String QuerySCSIInfo(Inventory inv, EInventoryItem_SCSICONTROLLER i, int iIndex)
        {
            String retString = "";
            InventoryInfo_ScsiController tempController = inv.ScsiController[iIndex];


            switch (i)
            {
                case EInventoryItem_SCSICONTROLLER.AVAILABILITY:
                {
                    return tempController.Availability;
                  

                }


                case EInventoryItem_SCSICONTROLLER.CAPTION:
                {
                    return tempController.Caption;
                 

                }

                case EInventoryItem_SCSICONTROLLER.DEVICEID:
                {
                    return tempController.DeviceID;
                  

                }


                    case EInventoryItem_SCSICONTROLLER.DRIVERNAME:
                {
                    return tempController.DriverName;
                  

                }


                    case EInventoryItem_SCSICONTROLLER.HARDWAREVERSION:
                {
                    return tempController.HardwareVersion;
                   

                }


                    case EInventoryItem_SCSICONTROLLER.MANUFACTURER:
                {
                   return tempController.Manufacturer;
                  

                }

                    // The member MAXTRANSFERATE returns MaxTransferRate.
                    case EInventoryItem_SCSICONTROLLER.MAXTRANSFERATE:
                {
                   return tempController.MaxTransferRate;
               

                }


                    case EInventoryItem_SCSICONTROLLER.NAME:
                {
                   return tempController.Name;
                 

                }


                    case EInventoryItem_SCSICONTROLLER.PROTECTIONMANAGEMENT:
                {
                    return tempController.ProtectionManagement;
                   

                }

                    case EInventoryItem_SCSICONTROLLER.PROTOCOLSUPPORTED:
                {
                    return tempController.ProtocolSupported;
                  

                }

                    case EInventoryItem_SCSICONTROLLER.STATUS:
                {
                    return tempController.Status;
                  

                }
            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of serial port iIndex of inv; members without a case return the
        /// empty string.
        /// </summary>
        private String QuerySerialPortInfo(Inventory inv, EInventoryItem_SERIALPORT i, int iIndex)
        {
            String retString = "";
            InventoryInfo_SerialPort tempPort = inv.SerialPort[iIndex];


            switch (i)
            {
                case EInventoryItem_SERIALPORT.AVAILABILITY:
                {
                    return tempPort.Availability;
                 

                }


                case EInventoryItem_SERIALPORT.DEVICEID:
                {
                    return tempPort.DeviceID;
                  

                }


                case EInventoryItem_SERIALPORT.MAXBAUDRATE:
                {
                   return tempPort.MaxBaudRate;
                 

                }

                case EInventoryItem_SERIALPORT.NAME:
                {
                    return tempPort.Name;
                 

                }

                case EInventoryItem_SERIALPORT.PROTOCOLSUPPORTED:
                {
                   return tempPort.ProtocolSupported;
                  

                }

                case EInventoryItem_SERIALPORT.PROVIDERTYPE:
                {
                    return tempPort.ProviderType;
                 

                }

                case EInventoryItem_SERIALPORT.STATUS:
                {
                    return tempPort.Status;
                 

                }
            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of sound device iIndex of inv; members without a case return
        /// the empty string.
        /// </summary>
        private String QuerySoundInfo(Inventory inv, EInventoryItem_SOUND i, int iIndex)
        {
            String retString = "";
            InventoryInfo_Sound tempController = inv.Sound[iIndex];


            switch (i)
            {
                case EInventoryItem_SOUND.AVAILABILITY:
                {
                    return tempController.Availability;
                  

                }

                case EInventoryItem_SOUND.DEVICEID:
                {
                    return tempController.DeviceID;
                  

                }

                case EInventoryItem_SOUND.MANUFACTURER:
                {
                   return tempController.Manufacturer;
                    

                }

                case EInventoryItem_SOUND.NAME:
                {
                    return tempController.Name;
                   

                }

                case EInventoryItem_SOUND.STATUS:
                {
                    return tempController.Status;
                  

                }
            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of system enclosure iIndex of inv; members without a case
        /// return the empty string.
        /// </summary>
        private String QuerySystemEnclosureInfo(Inventory inv, EInventoryItem_SYSTEMENCLOSURE i, int iIndex)
        {
            String retString = "";
            InventoryInfo_SystemEnclosure tempEnclosure = inv.SystemEnclosure[iIndex];


            switch (i)
            {
                case EInventoryItem_SYSTEMENCLOSURE.AUDIBLEALARM:
                {
                    return tempEnclosure.AudibleAlarm;
                  

                }

                case EInventoryItem_SYSTEMENCLOSURE.CABLEMANAGEMENTSTRATEGY:
                {
                   return tempEnclosure.CableManagementStrategy;
                   

                }

                case EInventoryItem_SYSTEMENCLOSURE.HEATGENERATION:
                {
                  return tempEnclosure.HeatGeneration;
                   

                }

                case EInventoryItem_SYSTEMENCLOSURE.LOCKPRESENT:
                {
                    return tempEnclosure.LockPresent;
                  

                }

                case EInventoryItem_SYSTEMENCLOSURE.MANUFACTURER:
                {
                   return tempEnclosure.Manufacturer;
                  

                }

                case EInventoryItem_SYSTEMENCLOSURE.MODEL:
                {
                    return tempEnclosure.Model;
                   
                }

                case EInventoryItem_SYSTEMENCLOSURE.NAME:
                {
                   return tempEnclosure.Name;
                  

                }

                // The member NUMBEROFPOWERCHORDS returns NumberOfPowerCords.
                case EInventoryItem_SYSTEMENCLOSURE.NUMBEROFPOWERCHORDS:
                {
                   return tempEnclosure.NumberOfPowerCords;
                   

                }

                case EInventoryItem_SYSTEMENCLOSURE.STATUS:
                {
                    return tempEnclosure.Status;
                  

                }

                case EInventoryItem_SYSTEMENCLOSURE.TAG:
                {
                   return tempEnclosure.Tag;

                }

                    case EInventoryItem_SYSTEMENCLOSURE.VISIBLEALARM:
                    {
                        return tempEnclosure.VisibleAlarm;
                    }
            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of USB controller iIndex of inv; members without a case return
        /// the empty string.
        /// </summary>
        private String QueryUSBInfo(Inventory inv, EInventoryItem_USBCONTROLLER i, int iIndex)
        {
            String retString = "";
            InventoryInfo_UsbController tempController = inv.UsbController[iIndex];


            switch (i)
            {
                case EInventoryItem_USBCONTROLLER.AVAILABILITY:
                {
                    return tempController.Availability;
                   

                }

                case EInventoryItem_USBCONTROLLER.DEVICEID:
                {
                    return tempController.DeviceID;
                    

                }

                case EInventoryItem_USBCONTROLLER.MANUFACTURER:
                {
                  return tempController.Manufacturer;
                    
                }

                case EInventoryItem_USBCONTROLLER.NAME:
                {
                    return tempController.Name;
                   

                }

                case EInventoryItem_USBCONTROLLER.STATUS:
                {
                    return tempController.Status;
                 

                }
            }
            // Reached only for members with no case.
            return retString;
        }

        /// <summary>
        /// Returns one stored field of video adapter iIndex of inv. ADAPTERRAM and the refresh
        /// rates come back as stored text, so "60" and "60 Hz" never match exactly. Members without
        /// a case return the empty string.
        /// </summary>
        private String QueryVideoAdapterInfo(Inventory inv, EInventoryItem_VIDEOADAPTER i, int iIndex)
        {
            String retString = "";
            InventoryInfo_VideoAdapter tempAdapter = inv.VideoAdapter[iIndex];


            switch (i)
            {
                case EInventoryItem_VIDEOADAPTER.ADAPTERDACTYPE:
                {
                    return tempAdapter.AdapterDACType;
                  

                }

                case EInventoryItem_VIDEOADAPTER.ADAPTERRAM:
                {
                    return tempAdapter.AdapterRAM;
                  

                }

                case EInventoryItem_VIDEOADAPTER.AVAILABILITY:
                {
                    return tempAdapter.Availability;
                   

                }

                case EInventoryItem_VIDEOADAPTER.CURRENTREFRESHRATE:
                {
                   return tempAdapter.CurrentRefreshRate;
                   

                }


                case EInventoryItem_VIDEOADAPTER.DESCRIPTION:
                {
                    return tempAdapter.Description;
                   

                }

                case EInventoryItem_VIDEOADAPTER.DEVICEID:
                {
                    return tempAdapter.DeviceID;
                   

                }

                case EInventoryItem_VIDEOADAPTER.DRIVERDATE:
                {
                    return tempAdapter.DriverDate;
                  

                }

                case EInventoryItem_VIDEOADAPTER.DRIVERVERSION:
                {
                    return tempAdapter.DriverVersion;
                    

                }

                case EInventoryItem_VIDEOADAPTER.MAXREFRESHRATE:
                {
                   return tempAdapter.MaxRefreshRate;
                    

                }

                case EInventoryItem_VIDEOADAPTER.MINREFRESHRATE:
                {
                   return tempAdapter.MinRefreshRate;
                   

                }

                case EInventoryItem_VIDEOADAPTER.MONOCHROME:
                {
                    return tempAdapter.Monochrome;
                   

                }

                case EInventoryItem_VIDEOADAPTER.NAME:
                {
                    
                    return tempAdapter.Name;
                

                }

                case EInventoryItem_VIDEOADAPTER.PROTOCOLSUPPORTED:
                {

                    return tempAdapter.ProtocolSupported;
                    
                   
                }

                case EInventoryItem_VIDEOADAPTER.STATUS:
                {
                   return tempAdapter.Status;
                   

                }

                case EInventoryItem_VIDEOADAPTER.VIDEOARCHITECTURE:
                {
                   return tempAdapter.VideoArchitecture;
               

                }

                case EInventoryItem_VIDEOADAPTER.VIDEOMEMORYTYPE:
                {
                    return tempAdapter.VideoMemoryType;
                    

                }

                case EInventoryItem_VIDEOADAPTER.VIDEOMODEDESCRIPTION:
                {
                   return tempAdapter.VideoModeDescription;
                    

                }

                case EInventoryItem_VIDEOADAPTER.VIDEOPROCESSOR:
                {
                    return tempAdapter.VideoProcessor;
                }
            }
            // Reached only for members with no case.
            return retString;
        }
        #endregion single inventory query methods
    }
}
