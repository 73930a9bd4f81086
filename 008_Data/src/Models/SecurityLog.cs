/*
 * Holds one security log row with host, user, CommonId and time. Action is a number rather than
 * text, and ExtraInfo holds free-form text.
 */
using System;
using Definitions;

namespace Data.Models
{
    public class SecurityLog : IEntity, ICommonIdEntity
    {
        public long Id { get; set; }
        public string Host { get; set; }
        public string User { get; set; }
        public long Action { get; set; }
        public string ExtraInfo { get; set; }
        public long CommonId { get; set; }
        public DateTime Time { get; set; }
    }
}
