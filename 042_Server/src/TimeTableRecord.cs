/*
 * Holds one timetable entry: console username, start and end times as strings, and group member
 * strings.
 */
using System.Collections.Generic;


namespace Server
{
    public class TimeTableRecord
    {
        public string ConsoleUsername { get; set; }

        public string StartTime { get; set; }

        public string EndTime { get; set; }

        public List<string> GroupMembers { get; set; }
    }
}
