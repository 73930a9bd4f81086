using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Clever
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum StudentHispanicEthnicity
    {
        [EnumMember(Value = "")]
        Empty,

        [EnumMember(Value = "Y")]
        Yes,

        [EnumMember(Value = "N")]
        No
    }
}
