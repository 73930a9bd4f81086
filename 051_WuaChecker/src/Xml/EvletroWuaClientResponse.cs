/*
 * Wrapper holding the list of updates found by the search.
 */
using System;
using System.Collections.Generic;

namespace WuaChecker.Xml
{
    [Serializable]
    public class EvletroWuaClientResponse
    {
        public List<Update> Updates { get; set; } 
    }
}
