namespace DataAccessLayer.Models.Queries
{
    class DataSourceQueries
    {
        /// <summary>
        /// 0- Name 1- Start Date (unixtime) 2- End Date (unixtime) 3- Size in MB 4- State 5- Active (bool: 1/0)
        /// </summary>
        public static string InsertDatasource { get { return "INSERT INTO Datasource(Name, StartingDateRange, EndingDateRange, SizeInMb, State, Active) VALUES (@name, @start, @end, @size, @state, @active)"; } }
        
        /// <summary>
        /// Name, Start date, End Date, Size in MB, State, ConnectionString Id, Active, Id
        /// </summary>
        public static string UpdateDataSource { get { return "UPDATE Datasource SET Name = @name, StartingDateRange = @start, EndingDateRange = @end, SizeInMb = @size, State = @state, ConnectionStringId = @conn, Active = @active WHERE Id = @id"; } }
        
        /// <summary>
        /// Id
        /// </summary>
        public static string DeleteDatasource { get { return "DELETE FROM Datasource WHERE Id = @id"; } }
        
        public static string SelectAllDatasource { get { return @"SELECT DS.Id, DS.Name, StartingDateRange, EndingDateRange, SizeInMb, State, Active, CS.Id, CS.Name, ConnectionString, Provider 
                        FROM Datasource DS LEFT OUTER JOIN ConnectionStringStore CS ON DS.ConnectionStringId = CS.Id "; } }

        /// <summary>
        /// Removes references of this connection string to any data source
        /// </summary>
        public static string RemoveReferencesToConnectionString { get { return "UPDATE Datasource SET ConnectionStringId = NULL, State = @state WHERE ConnectionStringId = @id"; } }

        /// <summary>
        /// Marks all datasources as inactive, preparing for the next active datasource to be tagged.
        /// </summary>
        public static string MarkAllDatasourcesAsInActive { get { return "UPDATE Datasource SET Active = 0"; } }

        public static string GetMetaForDatasource { get { return "SELECT MetaKey as 'Key', Value FROM WHL_Meta"; } }

        public static string GetMetaForDatasourceByKey { get { return "SELECT MetaKey as 'Key', Value FROM WHL_Meta where MetaKey = @key"; } }

        public static string InsertMetaData { get { return "INSERT INTO WHL_Meta (MetaKey, Value) VALUES (@key, @value)"; } }

    }
}
