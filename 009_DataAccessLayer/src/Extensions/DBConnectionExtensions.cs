/*
 * Reports whether a connection's state is exactly Open.
 */
namespace DataAccessLayer.Extensions
{
	using System.Data;

	public static class DBConnectionExtensions
	{
		public static bool IsOpen(this IDbConnection connection)
		{
			return connection.State == ConnectionState.Open;
		}
	}
}
