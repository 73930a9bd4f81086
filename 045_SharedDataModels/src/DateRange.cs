/*
 * Optional date bounds; either end may be null.
 */
using System;
using Newtonsoft.Json;

namespace SharedDataModels
{
    public class DateRange
    {
        [JsonProperty("from")]
        public DateTime? From;

        [JsonProperty("to")]
        public DateTime? To;
    }
}
