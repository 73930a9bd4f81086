/*
 * Lists the kinds of change event that can appear in JSON, each named by a dotted
 * resource-and-action string. Newtonsoft's StringEnumConverter reads and writes the EnumMember
 * values, so SchoolsUpdated is serialised as "schools.updated" rather than as its name or the
 * number 2.
 */
using System.Runtime.Serialization;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace Clever
{
    /// <summary>
    /// Numbers are set explicitly from 0 to 15, which keeps the integer form stable. Districts have
    /// only a created entry, while the other resources each have created, updated and deleted.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum EventType : int
    {
        [EnumMember(Value = "districts.created")]
        DistrictsCreated = 0,

        [EnumMember(Value = "schools.created")]
        SchoolsCreated = 1,

        [EnumMember(Value = "schools.updated")]
        SchoolsUpdated = 2,

        [EnumMember(Value = "schools.deleted")]
        SchoolsDeleted = 3,

        [EnumMember(Value = "students.created")]
        StudentsCreated = 4,

        [EnumMember(Value = "students.updated")]
        StudentsUpdated = 5,

        [EnumMember(Value = "students.deleted")]
        StudentsDeleted = 6,

        [EnumMember(Value = "sections.created")]
        SectionsCreated = 7,

        [EnumMember(Value = "sections.updated")]
        SectionsUpdated = 8,

        [EnumMember(Value = "sections.deleted")]
        SectionsDeleted = 9,

        [EnumMember(Value = "teachers.created")]
        TeachersCreated = 10,

        [EnumMember(Value = "teachers.updated")]
        TeachersUpdated = 11,

        [EnumMember(Value = "teachers.deleted")]
        TeachersDeleted = 12,

        [EnumMember(Value = "schooladmins.created")]
        SchoolAdminsCreated = 13,

        [EnumMember(Value = "schooladmins.updated")]
        SchoolAdminsUpdated = 14,

        [EnumMember(Value = "schooladmins.deleted")]
        SchoolAdminsDeleted = 15
    }
}
