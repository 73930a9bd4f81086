using DataAccessLayer.Warehousing.Datasources;

namespace DataAccessLayer.Models.QueueObjects.DataOperations
{
    /// <summary>
    /// An operation queue object that handles adding a new datasource, and ensuring its active.
    /// </summary>
    public class AddNewActiveDatasourceOperation : IQueueObject
    {
        public ObjectTypes ObjectType
        {
            get { return ObjectTypes.AddNewActiveDatasource; }
        }

        public string Name { get; set; }
        public DatasourceConnectionString ConnectionString { get; set; }        
    }
}
