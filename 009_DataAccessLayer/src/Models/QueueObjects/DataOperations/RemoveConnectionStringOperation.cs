/*
 * Queue object naming the connection string to remove, typed as RemoveConnectionString.
 */
namespace DataAccessLayer.Models.QueueObjects.DataOperations
{
    public class RemoveConnectionStringOperation : IQueueObject
    {
        public ObjectTypes ObjectType
        {
            get { return ObjectTypes.RemoveConnectionString; }
        }

        public string Name { get; set; }
    }
}
