using System.Collections.Generic;

namespace InventoryDllTest
{
    public class QueryResult
    {

        List<SingleQueryResult> _listSingleQueryResult;
        /// <summary>
        /// Returns all singles query result.
        /// </summary>
        public List<SingleQueryResult> SingleResults
        {
            get { return _listSingleQueryResult; }
            set { _listSingleQueryResult = value; }
        }

        string _strInfo;
        /// <summary>
        /// Returns the information that was queried.
        /// </summary>
        public string Info
        {
            get { return _strInfo; }
            set { _strInfo = value; }
        }

        string _strInfoMember;
        /// <summary>
        /// Returns the member queried.
        /// </summary>
        public string MemberToSearch
        {
            get { return _strInfoMember; }
            set { _strInfoMember = value; }
        }

        string _strInputString;
        /// <summary>
        /// Returns the input string used for the query.
        /// </summary>
        public string InputString
        {
            get { return _strInputString; }
            set { _strInputString = value; }
        }

        EQueryType _Type;
        /// <summary>
        /// Returns the query type used.
        /// </summary>
        public EQueryType QueryType
        {
            get { return _Type; }
            set { _Type = value; }
        }

        public QueryResult()
        {
            _listSingleQueryResult = new List<SingleQueryResult>();
            _Type = EQueryType.QueryType_NONE;
        }

    }
}
