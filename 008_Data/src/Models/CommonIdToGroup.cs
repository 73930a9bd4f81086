/*
 * One GroupToCommonId row linking a CommonId to a GroupId, with its own Id and record time.
 */
using System;

namespace Data.Models
{
    public class CommonIdToGroup : IEntity, ICommonIdEntity
    {
        public long Id { get; set; }

        public long CommonId { get; set; }

        public long GroupId { get; set; }

        public DateTime DateOfRecord { get; set; }
    }
}
