/*
 * Pairs a connection with a flag that decides whether disposing the wrapper disposes it; passing
 * false lets a using block borrow a connection that must stay open.
 */
using System;
using System.Data;

namespace DataAccessLayer.Warehousing
{
    internal class DatasourceConnection : IDisposable
    {
        public IDbConnection Connection { get; private set; }
        public bool ShouldAutoClose { get; private set; }

        public DatasourceConnection(IDbConnection conn, bool shouldClose = true)
        {
            Connection = conn;
            ShouldAutoClose = shouldClose;
        }

        public void Dispose()
        {
            if (ShouldAutoClose)
            {
                Connection.Dispose();
            }
        }
    }
}
