using System.Reflection;

namespace DataAccessLayer.Analysis.Events
{
    /// <summary>
    /// Identifies that the current connection has not been reachable
    /// </summary>
    [Obfuscation(Exclude = true, ApplyToMembers = true)]
    public class ConnectionFailedEvent : EventBase
    {
        public string Datasource { get; set; }

        public ConnectionFailedEvent(string datasource) : base(EventType.ConnectionError)
        {
            Datasource = datasource;
        }
    }
}
