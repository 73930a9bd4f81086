/*
 * Maps race strings in JSON to enum members through StringEnumConverter. Caucasian, Asian and
 * Unknown have no EnumMember, so they are read and written by their own names.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Clever
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum StudentRace : int
    {
        /// <summary>
        /// An empty JSON string maps to Empty, whose value is 0.
        /// </summary>
        [EnumMember(Value = "")]
        Empty,

        Caucasian, 
        Asian, 
        
        [EnumMember(Value = "Black or African American")]
        BlackOrAfricanAmerican, 
        
        [EnumMember(Value = "American Indian")]
        AmericanIndian, 
        
        [EnumMember(Value = "Hawaiian or Other Pacific Islander")]
        HawaiianOrOtherPacificIslander, 
        
        [EnumMember(Value = "Two or More Races")]
        TwoOrMoreRaces, 
        
        Unknown
    }
}
