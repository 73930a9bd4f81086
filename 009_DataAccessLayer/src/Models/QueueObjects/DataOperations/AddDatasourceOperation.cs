/*
 * Queue object carrying a datasource name and its connection string object, with its ObjectType
 * fixed to AddDatasource.
 */
using DataAccessLayer.Warehousing.Datasources;

namespace DataAccessLayer.Models.QueueObjects.DataOperations
{
    public class AddDatasourceOperation : IQueueObject
    {
        public ObjectTypes ObjectType
        {
            get { return ObjectTypes.AddDatasource; }
        }

        public string Name { get; set; }

        public DatasourceConnectionString ConnectionString { get; set; }
    }
}
