namespace DataAccessLayer.Models.QueueObjects
{
    public interface IQueueObject
    {
        /// <summary>
        /// Required, must match type that the model relates too, Cannot change
        /// </summary>
        ObjectTypes ObjectType { get; }
    }
}
