/*
 * Queue object carrying a name, a provider name and a connection string to add, tagged with the
 * AddConnectionString type.
 */
namespace DataAccessLayer.Models.QueueObjects.DataOperations
{
    public class AddConnectionStringOperation : IQueueObject
    {
        public ObjectTypes ObjectType
        {
            get { return ObjectTypes.AddConnectionString; }
        }

        public string Name { get; set; }

        public string ProviderName { get; set; }

        public string ConnectionString { get; set; }
    }
}
