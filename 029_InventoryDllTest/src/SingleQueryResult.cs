using System.Collections.Generic;

namespace InventoryDllTest
{
    public class SingleQueryResult
    {

        private List<string> _listPCNames;
        /// <summary>
        /// Returns the list of computer names found
        /// </summary>
        public List<string> PCNames
        {
            get { return _listPCNames; }
            set { _listPCNames = value; }
        }

        private string _strReturnedString;
        /// <summary>
        /// The result of the query is saved in the ReturnedString value
        /// </summary>
        public string ReturnedString
        {
            get { return _strReturnedString; }
            set { _strReturnedString = value; }
        }

        public SingleQueryResult()
        {
            _listPCNames = new List<string>();
        }
    }
}
