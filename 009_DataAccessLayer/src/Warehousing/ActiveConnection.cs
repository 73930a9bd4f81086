/*
 * Wraps an open IDbConnection together with the id of the datasource it belongs to, and turns the
 * connection's state changes into a Disconnected event. The event is raised when the connection
 * reports Closed or Broken, and other states are ignored. Only connections derived from
 * DbConnection expose StateChange, so other IDbConnection types never raise Disconnected.
 */
using DataAccessLayer.EventArgs;
using DataAccessLayer.Extensions;
using System;
using System.Data;
using System.Data.Common;

namespace DataAccessLayer.Warehousing
{
    internal class ActiveConnection : IDisposable
    {
        private IDbConnection connection;
        public event EventHandler Disconnected;
        public int DatasourceId { get; set; }

        public ActiveConnection(IDbConnection conn, int datasourceID)
        {
            connection = conn;
            DatasourceId = datasourceID;
            ConnectEvents();
        }

        /// <summary>
        /// The handler is unhooked before the connection is disposed, so closing through Dispose
        /// does not raise Disconnected.
        /// </summary>
        public void Dispose()
        {
            if (connection != null)
            {
                DisconnectEvents();
                connection.Dispose();
            }
        }

        public IDbConnection GetConnection()
        {
            return connection;
        }

        private void ConnectEvents()
        {
            DbConnection conn = (connection as DbConnection);
            if (conn != null)
            {
                conn.StateChange += OnStateChanged;
            }
        }

        private void DisconnectEvents()
        {
            DbConnection conn = (connection as DbConnection);
            if (conn != null)
            {
                conn.StateChange -= OnStateChanged;
            }
        }

        private void OnStateChanged(object sender, StateChangeEventArgs state)
        {
            ConnectionState newState = state.CurrentState;
            switch (newState)
            {
                case ConnectionState.Closed:
                case ConnectionState.Broken:
                    Disconnected.Raise(this);
                    break;
            }
        }
    }
}
