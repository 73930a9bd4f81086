using System;

namespace DataAccessLayer.Warehousing.DTO
{
    internal class MinMaxResult
    {
        public DateTime MaxRange { get; set; }
        public DateTime MinRange { get; set; }

        public MinMaxResult()
        {
        }

        public Boolean HasRanges()
        {
            return (MaxRange != DateTime.MinValue && MinRange != DateTime.MinValue);
        }
    }
}
