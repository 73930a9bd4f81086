/*
 * Holds one metadata entry as a key and its string value, set through either the constructor or
 * the properties.
 */
namespace DataAccessLayer.Models.Datasources
{
    public class DatasourceMeta
    {
        public MetaDataKey Key { get; set; }
        public string Value { get; set; }

        public DatasourceMeta()
        {
        }

        public DatasourceMeta(MetaDataKey key, string value)
        {
            this.Key = key;
            this.Value = value;
        }
    }
}
