using DataAccessLayer.Attributes;
using System;

namespace DataAccessLayer.Warehousing.Datasources.Schemas
{
    [Name("WHL_Meta")]
    public class DatasourceMetaTable : Models.SchemaParser.ITableObject
    {
        public int MetaKey
        {
            get;
            private set;
        }
        public string Value
        {
            get;
            private set;
        }
    }

    [Name("Datasource")]
    internal class DatasourceTable : Models.SchemaParser.ITableObject
    {
        [PrimaryKey(true)]
        public int Id { get; private set; }

        public string Name { get; private set; }
        public int ConnectionStringId { get; private set; }

        public DateTime StartingDateRange { get; private set; }
        public DateTime EndingDateRange { get; private set; }
        public int SizeInMb { get; private set; }
        public int State { get; private set; }
        public bool Active { get; private set; }
    }
}
