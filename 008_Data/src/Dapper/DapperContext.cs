using System.Data;
using System.Data.SQLite;

namespace Data.Dapper {
    public class DapperContext : IDapperContext, System.IDisposable {
        private readonly string _connectionString;
        private IDbConnection _connection;

        public DapperContext(string connectionString) {
            _connectionString = connectionString;
        }

        public IDbConnection Connection {
            get {
                if (_connection == null) {
                    _connection = new SQLiteConnection(_connectionString);
                }
                if (string.IsNullOrWhiteSpace(_connection.ConnectionString)) {
                    _connection.ConnectionString = _connectionString;
                }
                if (_connection.State == ConnectionState.Closed) {
                    _connection.Open();
                }
                return _connection;
            }
        }

        public T Execute<T>(System.Func<T> query) {
            return query();
        }

        public void Dispose() {
            if (_connection != null && _connection.State != ConnectionState.Closed) {
                _connection.Close();
                _connection = null;
            }
        }
    }
}
