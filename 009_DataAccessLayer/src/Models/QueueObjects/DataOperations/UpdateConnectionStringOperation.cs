/*
 * Queue object carrying a connection string's name, provider and new string, typed as
 * UpdateConnectionString.
 */
namespace DataAccessLayer.Models.QueueObjects.DataOperations
{
    public class UpdateConnectionStringOperation : IQueueObject
    {
        public ObjectTypes ObjectType
        {
            get { return ObjectTypes.UpdateConnectionString; }
        }

        public string Name { get; set; }
        public string ProviderName { get; set; }
        public string ConnectionString { get; set; }
    }
}
