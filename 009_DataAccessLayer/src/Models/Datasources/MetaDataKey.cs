namespace DataAccessLayer.Models.Datasources
{
    public enum MetaDataKey
    {
        /// <summary>
        /// Version of database schema, used to identify whether database is suitable for insertion / query operations (current implementation)
        /// </summary>
        SchemaVersion,

        /// <summary>
        /// The name of the server that the database is attached too, for the purpose of fault tollerance
        /// </summary>
        OwningSystem
    }
}
