using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Clever
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum StudentGender
    {
        [EnumMember(Value = "")]
        Empty,

        [EnumMember(Value = "M")]
        Male,

        [EnumMember(Value = "F")]
        Female,

        [EnumMember(Value = "X")]
        Other
    }
}
