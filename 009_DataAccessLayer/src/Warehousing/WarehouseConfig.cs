/*
 * Holds the settings handed to the warehouse: the target schema, a connection-string password, an
 * owner hash, a strict integrity flag and a query timeout that defaults to 60.
 */
using DataAccessLayer.Models.Schema;
using DataAccessLayer.Models.SchemaParser;
using System.Security.Cryptography;

namespace DataAccessLayer.Warehousing
{
    public class WarehouseConfig
    {
        public Schema SpecifiedSchema { get; private set; }
        public string ConnectionStringPassword { get; set; }
        public string OwnerHash { get; set; }
        public bool UseStrictIntegrityCheck { get; set; }
        public int QueryTimeout { get; set; }

        public WarehouseConfig()
        {
            SpecifiedSchema = new Schema();
            QueryTimeout = 60;
        }

        /// <summary>
        /// The meta table is added to the schema object passed in, not to a copy, so the caller's
        /// schema gains that table too.
        /// </summary>
        public void SetSchema(Schema targetSchema)
        {
            SpecifiedSchema = targetSchema;
            SpecifiedSchema.AddTable(GetMetaTable());
        }

        /// <summary>
        /// The password is left out of this text.
        /// </summary>
        public override string ToString()
        {
            return string.Format("Owner Hash:\t{0}\nStrict Check:\t{1}\nQuery timeout:\t{2}", OwnerHash, UseStrictIntegrityCheck, QueryTimeout);
        }

        private Table GetMetaTable()
        {
            return SchemaParser.ParseSingleTable(new Datasources.Schemas.DatasourceMetaTable());
        }
    }
}
