/*
 * Holds one foreign-key row from the SQL Server parser's catalog query; each property name matches
 * one of that query's column aliases.
 */
namespace DataAccessLayer.Connection.Abstraction.SchemaParsers.DTO
{
    class SQLServerForeignKeys
    {
        public string Name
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
        public string RefTable
        {
            get;
            set;
        }
        public string RefColumn
        {
            get;
            set;
        }
    }
}
