/*
 * Gathers an expiry run's deleted-row total, status, elapsed milliseconds and table names; the
 * per-item result list starts empty, while Tables starts null.
 */
using System.Collections.Generic;
using System.Xml.Serialization;
namespace DataAccessLayer.Models.QueueObjects.DataOperations.Expiry
{
    public class ExpiryResult 
    {
        public int RowsDeleted { get; set; }
        public ExpiryOpResult ResultStatus { get; set; }
        public long ElapsedTimeInMilliSeconds { get; set; }
        public List<string> Tables { get; set; }
        public List<IndividualExpiryResult> Results { get; set; } = new List<IndividualExpiryResult>();
    }
}
