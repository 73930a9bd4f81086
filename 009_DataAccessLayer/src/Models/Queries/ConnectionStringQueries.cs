/*
 * Supplies fixed SQL text to list, delete, update and insert rows of the ConnectionStringStore
 * table. Callers bind the named parameters @Id, @conn, @provider and @name, and the insert names
 * no Id column.
 */
namespace DataAccessLayer.Models.Queries
{
    class ConnectionStringQueries
    {
        public static string SelectAllConnectionString { get { return "SELECT Id, Name, ConnectionString, Provider FROM ConnectionStringStore"; } }

        public static string DeleteConnectionString { get { return "DELETE FROM ConnectionStringStore WHERE Id = @Id"; } }

        public static string UpdateConnectionString { get { return "UPDATE ConnectionStringStore SET ConnectionString = @conn, Provider = @provider, Name = @name  WHERE Id =@Id"; } }

        public static string AddConnectionString { get { return "INSERT INTO ConnectionStringStore (ConnectionString, Provider, Name) VALUES (@conn, @provider, @name)"; } }

    }
}
