namespace DataAccessLayer.Models.QueueObjects.QueryOperations
{
    public interface IQueryMapping
    {
        /// <summary>
        /// Represents the ID of the datasource this property pertains this map, default of 0 represens instance not originating from datasource (id line)
        /// </summary>
        int DatasourceID { get; set; }
    }
}
