/*
 * Adapts SQLiteConnection to the provider interface under the name "SQLite". Open with a string
 * opens the connection before returning it, while Create and the parameterless Open return it
 * unopened. Test reports whether opening succeeds, disposing the connection when it does.
 */
namespace DataAccessLayer.Connection
{
	using System.Data;
	using System.Data.SQLite;
	using Interfaces;

	internal class SQLiteInterface : IDbInterface
	{
		public string ProviderName
		{
			get
			{
				return "SQLite";
			}
		}

		public IDbConnection Open(string connectionString)
		{
			var connection = new SQLiteConnection(connectionString);
			connection.Open();

			return connection;
		}

		public IDbConnection Open()
		{
			var connection = new SQLiteConnection();

			return connection;
		}

		public IDbConnection Create(string connectionString)
		{
			var connection = new SQLiteConnection(connectionString);

			return connection;
		}

		public bool Test(string connectionString)
		{
			try
			{
				using (Open(connectionString))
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
