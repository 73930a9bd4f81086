/*
 * Copies every entry of other into dictionary in place and returns it for chaining. A null other
 * leaves it unchanged, and a key already present makes Add throw after the earlier entries were
 * copied.
 */
using System.Collections.Generic;
using System.Linq;

namespace Server.PolicyProfiles
{
    public static class PolicyPropertyResultDictionaryExtensions
    {
        public static Dictionary<string, object> Merge(this Dictionary<string, object> dictionary, Dictionary<string, object> other)
        {
            if (other != null)
            {
                other.ToList().ForEach(o => { dictionary.Add(o.Key, o.Value); });
            }

            return dictionary;
        }
    }
}
