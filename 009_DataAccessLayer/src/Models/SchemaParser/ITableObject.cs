namespace DataAccessLayer.Models.SchemaParser
{
    /// <summary>
    /// Marks a class whose properties describe a table; the SchemaParser reads its name, columns and key attributes
    /// </summary>
    public interface ITableObject
    {
    }
}
