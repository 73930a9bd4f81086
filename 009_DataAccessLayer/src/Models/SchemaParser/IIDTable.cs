namespace DataAccessLayer.Models.SchemaParser
{
    /// <summary>
    /// Defines the expected datasource configuration for all ID named tables
    /// </summary>
    public interface IIDTable : ITableObject
    {
        /// <summary>
        /// Primary Key Key
        /// </summary>
        int ID { get; set; }
    }
}
