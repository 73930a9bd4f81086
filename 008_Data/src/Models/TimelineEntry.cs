/*
 * Holds one timeline row as public fields for user, time, host, action and detail. Only Id is a
 * property.
 */
using System;

namespace Data.Models
{
    public class TimelineEntry : IEntity
    {
        public string User;
        public DateTime DateOfRecord;
        public string Hostname;
        public string Action;
        public string Detail;
        #region IEntity

        public long Id { get; set; }

        #endregion
    }
}
