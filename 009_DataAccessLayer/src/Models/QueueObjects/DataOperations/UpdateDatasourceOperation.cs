/*
 * Queue object carrying a datasource name and a connection string object, with its ObjectType
 * fixed to UpdateDatasource.
 */
using DataAccessLayer.Warehousing.Datasources;

namespace DataAccessLayer.Models.QueueObjects.DataOperations
{
    public class UpdateDatasourceOperation : IQueueObject
    {
        public ObjectTypes ObjectType
        {
            get { return ObjectTypes.UpdateDatasource; }
        }

        public string Name { get; set; }

        public DatasourceConnectionString ConnectionString { get; set; }
    }
}
