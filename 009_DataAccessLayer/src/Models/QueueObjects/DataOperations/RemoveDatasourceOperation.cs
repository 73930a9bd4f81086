/*
 * Queue object naming the datasource to remove, typed as RemoveDatasource.
 */
namespace DataAccessLayer.Models.QueueObjects.DataOperations
{
    public class RemoveDatasourceOperation : IQueueObject
    {
        public ObjectTypes ObjectType
        {
            get { return ObjectTypes.RemoveDatasource; }
        }

        public string Name { get; set; }
    }
}
