/*
 * Keeps a registry of database providers keyed by provider name and hands out connections from the
 * provider a caller names. The constructor fills the registry once, and every public call after
 * that looks the provider up through GetInterface and passes the work to it. An unknown name
 * raises InterfaceNotFoundException, so callers can use HasProviderNamed to check a name first.
 */
namespace DataAccessLayer.Connection
{
	using System.Collections.Generic;
	using System.Data;
	using Exceptions.Connection;
	using Interfaces;

	public class ConnectionFactory
	{
		private Dictionary<string, IDbInterface> dbInterfaces;

		public ConnectionFactory()
		{
			this.dbInterfaces = new Dictionary<string, IDbInterface>();
			this.RegisterAllProviders();
		}

		private void RegisterAllProviders()
		{
			this.RegisterDBProvider(new SQLiteInterface());
			this.RegisterDBProvider(new SQLServerInterface());
		}

		private void RegisterDBProvider(IDbInterface dbInterface)
		{
			// When two providers report the same name, the first one registered is kept and later
			// ones are skipped without any error.
			if (!this.dbInterfaces.ContainsKey(dbInterface.ProviderName))
			{
				this.dbInterfaces.Add(dbInterface.ProviderName, dbInterface);
			}
		}

		private IDbInterface GetInterface(string providerName)
		{
			IDbInterface returnInterface;
			if (this.dbInterfaces.TryGetValue(providerName, out returnInterface))
			{
				return returnInterface;
			}

			// Callers get an exception rather than null, so the public methods never pass the call
			// on to a missing provider.
			throw new InterfaceNotFoundException(providerName);
		}

		public bool HasProviderNamed(string providerName)
		{
			return this.dbInterfaces.ContainsKey(providerName);
		}

		public IDbConnection GetConnection(string providerName, string connectionString)
		{
			return GetInterface(providerName).Open(connectionString);
		}

		public IDbConnection GetConnection(string providerName)
		{
			return GetInterface(providerName).Open();
		}

		/// <summary>
		/// Unlike GetConnection, this goes through the provider's Create, which builds the
		/// connection without opening it.
		/// </summary>
		public IDbConnection GetInactiveConnection(string providerName, string connectionString)
		{
			return GetInterface(providerName).Create(connectionString);
		}

		public bool Test(string providerName, string connectionString)
		{
			return GetInterface(providerName).Test(connectionString);
		}

		public List<string> AvailableProviders()
		{
			List<string> providers = new List<string>();

			foreach (var provider in this.dbInterfaces)
			{
				providers.Add(provider.Key);
			}	

			return providers;
		}
	}
}
