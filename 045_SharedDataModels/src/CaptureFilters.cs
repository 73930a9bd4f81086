/*
 * Filter criteria for querying captures, plus the related severity, status and type enums.
 * Collection and range fields start as empty objects, but Severity, Status and Type have no
 * initializer and stay null on a plain new CaptureFilters(). DefaultFilters builds a fresh
 * instance on every read, filling those three with every member of their enum and the rest with
 * empty values.
 */
using System.Collections.Generic;

using Newtonsoft.Json;

namespace SharedDataModels
{
    public class CaptureFilters
    {
        /// <summary>
        /// Null unless set, populated by DefaultFilters or present in the JSON.
        /// </summary>
        [JsonProperty("severity")]
        public IEnumerable<CaptureSeverity> Severity;

        [JsonProperty("status")]
        public IEnumerable<CaptureStatus> Status;

        [JsonProperty("type")]
        public IEnumerable<CaptureType> Type;

        [JsonProperty("dateRange")]
        public DateRange DateRange = new DateRange();

        [JsonProperty("groups")]
        public IEnumerable<string> Groups = new List<string>();

        [JsonProperty("timeSlice")]
        public TimeSlice TimeSlice = new TimeSlice();

        [JsonProperty("users")]
        public IEnumerable<User> Users = new List<User>();

        [JsonProperty("policies")]
        public IEnumerable<string> Policies = new List<string>();

        /// <summary>
        /// A new object is returned on each access, so a caller can modify the result without
        /// affecting any other caller's defaults.
        /// </summary>
        public static CaptureFilters DefaultFilters
        {
            get
            {
                return new CaptureFilters()
                {
                    Severity = EnumUtils.All<CaptureSeverity>(),
                    Status = EnumUtils.All<CaptureStatus>(),
                    Type = EnumUtils.All<CaptureType>(),
                    DateRange = new DateRange(),
                    Groups = new List<string>(),
                    TimeSlice = new TimeSlice(),
                    Users = new List<User>(),
                    Policies = new List<string>(),
                };
            }
        }
    }

    public enum CaptureSeverity
    {
        Minor,
        Moderate,
        Severe,
    }

    public enum CaptureStatus
    {
        Unclassified,
        RequiresAttention,
        UnderInvestigation,
        Escalated,
        ResolvedAsFalsePositive,
        Resolved,
    }

    public enum CaptureType
    {
        Website,
        WrittenWord,
        Application,
        WindowCaption,
        WebsiteContent,
        WhiteList,
        EmailContent,
    }
}
