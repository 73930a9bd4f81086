/*
 * One window row: host, user, caption and a numeric Status, keyed by Id, with a CommonId and Time.
 */
using System;

namespace Data.Models
{
    public class Window : IEntity, ICommonIdEntity
    {
        public long Id { get; set; }

        public string Host { get; set; }

        public string User { get; set; }

        public string Caption { get; set; }

        public long Status { get; set; }

        public long CommonId { get; set; }

        public DateTime Time { get; set; }
    }
}
