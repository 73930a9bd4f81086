/*
 * Builds the JSON body of an event from a model. It serializes the original model without nulls
 * and keeps only the properties whose JSON names were requested. It then writes every field marked
 * with both JsonProperty and EventMetaData, taking the values from the updated model. Fields are
 * matched by their JsonProperty names through reflection over the public fields of T, and
 * FieldInfoForJsonField carries each name together with its reflected field.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Taltetra.Service.Common.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Taltetra.Service.Common.Models
{
    /// <summary>
    /// Marker attribute with no members; fields that carry it together with JsonProperty are copied
    /// from the updated model into the event JSON.
    /// </summary>
    public class EventMetaDataAttribute : Attribute
    {
    }
}

namespace Taltetra.Service.Common.Extensions
{
    public static class ModelBaseExtensions
    {
        /// <summary>
        /// Example: fields ["name"], original {name:"a", revision:"r1", sequence:1}, and updated
        /// revision "r2", sequence 2 give {name:"a", revision:"r2", sequence:2}. Metadata fields
        /// are added even when they are not listed.
        /// </summary>
        public static JObject CreateJObjectWithEventMetaDataAndSpecifiedFields<T>(
            this T originalModel,
            IEnumerable<string> fields,
            T updatedModel) where T : ModelBase
        {
            var modelWithOnlySpecifiedFields = CreateJObjectWithOnlySpecifiedFields(originalModel, fields);

            // Get a list of the field infos for all the fields marked with the attribute, along with their ObjectMember name
            var eventMetaDataFields = typeof(T).GetFields()
                .Where(p => p.GetCustomAttributes(typeof(JsonPropertyAttribute), true).Any()
                            && p.GetCustomAttributes(typeof(EventMetaDataAttribute), true).Any())
                .Select(p => new FieldInfoForJsonField
                {
                    JsonFieldName = ((JsonPropertyAttribute) p.GetCustomAttributes(typeof(JsonPropertyAttribute), true)
                        .Single()).PropertyName,
                    FieldInfo = p
                });
            
            // The reflection query above is lazy, so it runs here, when AddFields enumerates it.
            modelWithOnlySpecifiedFields.AddFields(eventMetaDataFields, updatedModel);
            return modelWithOnlySpecifiedFields;
        }


        /// <summary>
        /// Because nulls are ignored during serialization, a requested field whose value is null
        /// does not appear in the result.
        /// </summary>
        private static JObject CreateJObjectWithOnlySpecifiedFields<T>(this T model, IEnumerable<string> fieldsToKeep)
            where T : ModelBase
        {
            var fullObject = JObject.FromObject(model, new JsonSerializer {NullValueHandling = NullValueHandling.Ignore});
            return KeepOnlySpecifiedFieldsInJsonObject(fullObject, fieldsToKeep.Select(field => field.JsonFieldInfo<T>()));
        }

        /// <summary>
        /// Works on a deep clone, so the passed object is left unchanged. The names to remove are
        /// collected with ToList first, so Properties() is not changed while it is being
        /// enumerated.
        /// </summary>
        private static JObject KeepOnlySpecifiedFieldsInJsonObject(
            JObject modeWithAllTheFields,
            IEnumerable<FieldInfoForJsonField> fieldInfoForJsonFields)
        {
            var copyOfModeWithAllTheFields = (JObject) modeWithAllTheFields.DeepClone();
            var fieldsToRemove = copyOfModeWithAllTheFields
                .Properties()
                .Select(p => p.Name)
                .Where(n => !fieldInfoForJsonFields.Any(f => n == f.JsonFieldName))
                .ToList();
            
            fieldsToRemove.ForEach(n => copyOfModeWithAllTheFields.Remove(n));
            return copyOfModeWithAllTheFields;
        }
    }

    public static class JObjectExtensions
    {
        /// <summary>
        /// The indexer assignment overwrites a property that already exists and appends one that
        /// does not.
        /// </summary>
        public static void AddFields<T>(
            this JObject destinationJObject,
            IEnumerable<FieldInfoForJsonField> fields,
            T sourceModel)
        {
            foreach (var field in fields)
                destinationJObject[field.JsonFieldName] =
                    new JValue(field.FieldInfo.GetValue(sourceModel));
        }
    }

    /// <summary>
    /// FieldInfo is null when no field of the type has a matching JsonProperty name.
    /// </summary>
    public class FieldInfoForJsonField
    {
        public string JsonFieldName;
        public FieldInfo FieldInfo;
    }

    public static class StringExtensions
    {
        /// <summary>
        /// Returns the first public field of T whose JsonProperty name equals the string. When
        /// nothing matches, JsonFieldName is still set, so filtering by name keeps working.
        /// </summary>
        public static FieldInfoForJsonField JsonFieldInfo<T>(this string fieldName)
        {
            var fieldInfo = typeof(T)
                .GetFields()
                .FirstOrDefault(p => p.GetCustomAttributes(typeof(JsonPropertyAttribute), true)
                    .Any(attr => (attr as JsonPropertyAttribute)?.PropertyName == fieldName));
            
            return new FieldInfoForJsonField{JsonFieldName = fieldName, FieldInfo = fieldInfo};
        }
    }
}
