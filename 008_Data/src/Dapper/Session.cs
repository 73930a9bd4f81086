using System.Collections.Generic;
using Dapper;

namespace Data.Dapper {
    public class Session : ISession {
        private readonly IDapperContext _context;

        public Session(string connectionString) {
            _context = new DapperContext(connectionString);
        }

        public Session(IDapperContext context) {
            _context = context;
        }

        public virtual IEnumerable<T> Query<T>(string query, object param) {
            return _context.Execute(() => _context.Connection.Query<T>(query, param));
        }
    }
}
