using System;
using System.Diagnostics;
using System.Reflection;
using log4net;

namespace Data {
    public class Database : IDatabase {
        private readonly ISession _session;

        public long Id { get; }
        public DateTime LastModified { get; set; }

        public Database(ISession session) {
            _session = session;
        }

        public Database(ISession session, long id, DateTime lastModified) {
            Id = id;
            _session = session;
            LastModified = lastModified;
        }

        public T Query<T>(IQuery<T> query) {
            var sw = new Stopwatch();
            sw.Start();
            var result = query.Execute(_session);
            Log.DebugFormat("Query of {0} took: {1} ms", query.GetType().Name, sw.ElapsedMilliseconds);
            return result;
        }
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
    }
}
