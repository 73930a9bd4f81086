/*
 * Turns raw "from,to" lines into a dictionary of username mappings whose key lookups ignore case.
 */
using System.Collections.Generic;
using System.Linq;

namespace Server.CleverService
{
    public class CustomUsernameMapBuilder
    {
        public CustomUsernameMapBuilder(string[] usernameMappings)
        {
            // Lines that fail to parse are dropped. For keys that differ only by case, Distinct
            // keeps the first line. Without that step, ToDictionary would throw on the repeated
            // key.
            UsernameMap = usernameMappings
                .Select(ParseUsernameMapping)
                .Where(usernameMap  => usernameMap != null)
                .Distinct(new UsernameMapEqualityComparer())
                .ToDictionary(
                    usernameMap => usernameMap.Key, 
                    usernameMap => usernameMap.Value, 
                    System.StringComparer.InvariantCultureIgnoreCase
                );
        }

        private static UsernameMap ParseUsernameMapping(string usernameMapping)
        {
            if (usernameMapping == null)
            {
                return null;
            }

            // Only the first two comma fields are kept and trimmed, and blank ones are then
            // removed. So "a,b,c" gives ["a","b"], while "a, ,b" gives ["a"], which Build rejects
            // as null.
            var keyValuePair = usernameMapping
                .Split(',')
                .Select(i => i.Trim())
                .Take(2)
                .Where(i => !string.IsNullOrWhiteSpace(i))
                .ToArray();
            
            return Server.CleverService.UsernameMap.Build(keyValuePair);
        }

        public IReadOnlyDictionary<string, string> UsernameMap { get; }
    }
}
