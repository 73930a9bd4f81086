/*
 * Adapts SqlConnection to the provider interface under the name "SQLServer". Open with a string
 * opens the connection before returning it, while Create and the parameterless Open return it
 * unopened. Test reports whether opening succeeds, disposing the connection when it does.
 */
namespace DataAccessLayer.Connection
{
	using System.Data;
	using System.Data.SqlClient;
	using Interfaces;

	internal class SQLServerInterface : IDbInterface
	{
		public string ProviderName
		{
			get
			{
				return "SQLServer";
			}
		}

		public IDbConnection Open(string connectionString)
		{
			var connection = new SqlConnection(connectionString);
			connection.Open();

			return connection;
		}

		public IDbConnection Open()
		{
			var connection = new SqlConnection();

			return connection;
		}

		public IDbConnection Create(string connectionString)
		{
			var connection = new SqlConnection(connectionString);

			return connection;
		}

		public bool Test(string connectionString)
		{
			try
			{
				using(Open(connectionString))
				{
					return true;
				}
			}
			catch
			{
				return false;
			}
		}
	}
}
