/*
 * Holds the outcome of a Clever import: status text, detail text and import time.
 */
namespace Server.CleverService
{
    using System;

    public class CleverImportStatus
    {
        public string Status;

        public string Detail;

        public DateTime ImportTime;

        public CleverImportStatus()
        {
            // Fields start as empty strings and DateTime.MinValue instead of null.
            Status = "";
            Detail = "";
            ImportTime = DateTime.MinValue;

        }
    }
}
