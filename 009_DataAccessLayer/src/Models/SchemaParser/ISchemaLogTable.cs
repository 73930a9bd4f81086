using System;

namespace DataAccessLayer.Models.SchemaParser
{
    /// <summary>
    /// Describes the expected structure for the SchemaLog table, used to identify schema changes
    /// </summary>
    public interface ISchemaLogTable : ITableObject
    {
        /// <summary>
        /// When this record was added
        /// </summary>
        DateTime DateOfRecord { set; get; }
    }
}
