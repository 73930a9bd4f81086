namespace DataAccessLayer.Repository
{
    public interface IRepositoryItem
    {
        /// <summary>
        /// Unique ID. Should autoincrement during uploads, if ID > 0, update.
        /// </summary>
        int ID { get; set; }
    }
}
