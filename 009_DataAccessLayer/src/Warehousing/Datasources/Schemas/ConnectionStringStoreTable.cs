using DataAccessLayer.Attributes;

namespace DataAccessLayer.Warehousing.Datasources.Schemas
{
    [Name("ConnectionStringStore")]
    internal class ConnectionStringStoreTable : Models.SchemaParser.ITableObject
    {
        [PrimaryKey(true)]
        public int Id { get; private set; }
        public string Name { get; private set; }
        public string ConnectionString { get; private set; }
        public string Provider { get; private set; }
    }
}
