namespace DataAccessLayer.Models.Datasources
{
    public enum State
    {
        /// <summary>
        /// Datasource is ready and change can be pushed onto the object
        /// </summary>
        Ready,

        /// <summary>
        /// Datasource operation is currently offline, pending connection
        /// </summary>
        Offline,

        /// <summary>
        /// Datsource is attempting a connection operation
        /// </summary>
        Attaching,

        /// <summary>
        /// Datasource is beginning undergoing processes to become offline
        /// </summary>
        Detaching,

        /// <summary>
        /// Internal database schema is invalid (tables incorrect or columns incorrect)
        /// </summary>
        SchemaCorrupt,

        /// <summary>
        /// Underlying providers are invalid, please re-install
        /// </summary>
        ProviderIsCorrupt,

        /// <summary>
        /// Target meta data specifies that it may be the incorrect target for the given operation
        /// </summary>
        TargetSchemaNotSuitable,

        /// <summary>
        /// Target meta data specifies that it was created by another server with Analytics datasource functionality
        /// </summary>
        TargetCreatedByDifferentServer,

        /// <summary>
        /// Datasource's connection string is not set
        /// </summary>
        NoConnectionString,

        /// <summary>
        /// Connection string is invalid
        /// </summary>
        InvalidConnectionString,

        /// <summary>
        /// RequirePermissions callback was not handled
        /// </summary>
        RequirePermissionsNotSpecified,

        /// <summary>
        /// Datasource is definately offline
        /// </summary>
        UnReachable
    }
}
