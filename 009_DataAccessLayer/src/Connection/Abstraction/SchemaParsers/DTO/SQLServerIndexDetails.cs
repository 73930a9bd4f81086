/*
 * Holds one row of the SQL Server index-details query, one per index column; property names match
 * the query's aliases, and PrimaryKey, Unique and Identity drive how the index is classified.
 */
using System;

namespace DataAccessLayer.Connection.Abstraction.SchemaParsers.DTO
{
    class SQLServerIndexDetails
    {
        public string Name
        {
            get;
            set;
        }
        public string Type
        {
            get;
            set;
        }
        public bool PrimaryKey
        {
            get;
            set;
        }
        public bool Unique
        {
            get;
            set;
        }
        public string Table
        {
            get;
            set;
        }
        public string Column
        {
            get;
            set;
        }

        public bool Identity
        {
            get;
            set;
        }
    }
}
