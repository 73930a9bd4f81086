/*
 * Reads and writes properties of policy and group-policy objects by name through reflection.
 * Values are converted to the target property type on write and to text for filter matching.
 * Lookups use the public property of the object's runtime type whose name matches exactly.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using MsmProfiles;

namespace Server.PolicyProfiles
{
    public static class PolicyExtensions
    {
        public static KeyValuePair<string, object> KeyValuePair(this clsPolicy policy, string property)
        {
            return new KeyValuePair<string, object>(property, policy.GetPropertyValue(property));
        }
        
        public static KeyValuePair<string, object> KeyValuePair(this clsGroupPolicy policy, string property)
        {
            return new KeyValuePair<string, object>(property, policy.GetPropertyValue(property));
        }
        
        /// <summary>
        /// Sets entries in the dictionary's enumeration order; an exception stops the loop and
        /// leaves the earlier properties already changed.
        /// </summary>
        public static void SetProperties(this clsGroupPolicy obj, Dictionary<string, object> properties)
        {
            foreach (var keyValuePair in properties)
            {
                obj.SetPropertyValue(keyValuePair.Key, keyValuePair.Value);
            }
        }
        
        /// <summary>
        /// The name must exist on the runtime type, otherwise the null type makes the IsEnum check
        /// throw. Enums are parsed from the value's text, so a member name or its number as text
        /// both work. Other types go through Convert.ChangeType, so "3" becomes 3 for an int
        /// property.
        /// </summary>
        public static void SetPropertyValue(this clsGroupPolicy obj, string property, object value)
        {
            var propertyType = obj.GetType().GetProperty(property)?.PropertyType;

            if (propertyType.IsEnum)
            {
                var enumValue = Enum.Parse(propertyType, value.ToString());
                obj.GetType().GetProperty(property)?.SetValue(obj, enumValue);
                return;
            }

            var convertedPropertyValue = Convert.ChangeType(value, propertyType);
            
            obj.GetType().GetProperty(property)?.SetValue(obj, convertedPropertyValue);
        }
        
        /// <summary>
        /// Throws when the property is unknown or its value is null; the group-policy Filter relies
        /// on this to treat such entries as non-matches.
        /// </summary>
        public static string GetPropertyValueAsString(this clsGroupPolicy obj, string property)
        {
            return obj.GetPropertyValue(property).ToString();
        }
        
        public static object GetPropertyValue(this clsGroupPolicy obj, string property)
        {
            return obj.GetType().GetProperty(property)?.GetValue(obj);
        }
        
        public static string GetPropertyValueAsString(this clsPolicy obj, string property)
        {
            return obj.GetPropertyValue(property).ToString();
        }
        
        public static object GetPropertyValue(this clsPolicy obj, string property)
        {
            return obj.GetType().GetProperty(property)?.GetValue(obj);
        }

        /// <summary>
        /// Compares the text from ToString against the filter values, so a bool property is matched
        /// as "True" or "False".
        /// </summary>
        public static bool MatchesFilter(this clsPolicy policy, PoliciesRetrievalSchemeFilter filter)
        {
            var value = GetPropertyValueAsString(policy, filter.Property);

            return filter.Values.Contains(value);
        }

        /// <summary>
        /// Plain string equality, so GUID text that differs only in letter case or braces does not
        /// match.
        /// </summary>
        public static bool GuidsMatch(this clsGroup group, string groupGuid)
        {
            return group.GroupNameAndType.GroupGUID == groupGuid;
        }
    }
}
