/*
 * A plain data holder pairing an identifier and a type with a loose bag of named property values.
 */
using System.Collections.Generic;
using ApplicationDataDLL;
using Newtonsoft.Json;

namespace Server.Controllers
{
    public class PolicyApplicatorDatum
    {
        public string Identifier { get; set; }
        public string Type { get; set; }
        public Dictionary<string, object> Properties { get; set; }
    }
}
