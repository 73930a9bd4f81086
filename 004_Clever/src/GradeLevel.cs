/*
 * Maps grade strings in JSON to enum members through StringEnumConverter, with EnumMember values
 * for grades one to twelve.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Clever
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum GradeLevel : int {
        Other = 0,

        [EnumMember(Value = "1")]
        One,

        [EnumMember(Value = "2")]
        Two,

        [EnumMember(Value = "3")]
        Three,

        [EnumMember(Value = "4")]
        Four,

        [EnumMember(Value = "5")]
        Five,

        [EnumMember(Value = "6")]
        Six,

        [EnumMember(Value = "7")]
        Seven,

        [EnumMember(Value = "8")]
        Eight,

        [EnumMember(Value = "9")]
        Nine,

        [EnumMember(Value = "10")]
        Ten,

        [EnumMember(Value = "11")]
        Eleven,

        [EnumMember(Value = "12")]
        Twelve,

        /// <summary>
        /// Members without EnumMember are serialised by name, so this one is written as
        /// "PreKindergarten". Implicit numbering gives it 13, then Kindergarten 14 and PostGraduate
        /// 15.
        /// </summary>
        PreKindergarten,

        Kindergarten,

        PostGraduate
    }
}
