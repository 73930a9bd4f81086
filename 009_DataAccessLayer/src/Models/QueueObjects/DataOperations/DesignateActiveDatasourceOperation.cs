namespace DataAccessLayer.Models.QueueObjects.DataOperations
{
    /// <summary>
    /// An operation queue object that specifies and designates an active datasource for sending operations to.
    /// </summary>
    public class DesignateActiveDatasourceOperation : IQueueObject
    {
        public ObjectTypes ObjectType
        {
            get { return ObjectTypes.DesignateNewActiveDatasource; }
        }

        public string ActiveDatasource { get; set; }
    }
}
