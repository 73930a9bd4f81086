/*
 * Queue object carrying only a datasource name, with its ObjectType fixed to
 * UpdateDatasourceStats.
 */
using DataAccessLayer.Warehousing.Datasources;

namespace DataAccessLayer.Models.QueueObjects.DataOperations
{
    public class UpdateDatasourceStatsOperation : IQueueObject
    {
        public ObjectTypes ObjectType
        {
            get { return ObjectTypes.UpdateDatasourceStats; }
        }

        public string Name { get; set; }
    }
}
