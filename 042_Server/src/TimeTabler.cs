/*
 * Wraps a list of timetable records in a single Data property.
 */
using System.Collections.Generic;

namespace Server
{
    public class TimeTabler
    {
        public List<TimeTableRecord> Data { get; set; }
    }
}
