/*
 * Holds one delete log row (host, user, path, the shared CommonId and the record time), keyed by
 * Id.
 */
using System;
using Definitions;

namespace Data.Models
{
    public class DeleteLog : IEntity, ICommonIdEntity
    {
        public long Id { get;  set; }
        public string Host { get; set; }
        public string User { get; set; }
        public string Path { get; set; }
        public long CommonId { get; set; }
        public DateTime Time { get; set; }
    }
}
