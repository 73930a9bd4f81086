using System;

namespace DataAccessLayer.Analysis.DTO
{
    /// <summary>
    /// Object that stores the date range of when a sequency of events was captured
    /// </summary>
    public class DateRange
    {
        /// <summary>
        /// Date range object, defaults to DateTime.Min -> DateTime.Max
        /// </summary>
        public DateRange()
        {
            Start = DateTime.MinValue;
            End = DateTime.MaxValue;
        }

        /// <summary>
        /// Date time when the first event was captured
        /// </summary>
        public DateTime Start { get; set; }

        /// <summary>
        /// Date time when the last event was captured
        /// </summary>
        public DateTime End { get; set; }
    }
}
