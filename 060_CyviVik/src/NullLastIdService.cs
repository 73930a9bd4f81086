using Server.Data;

namespace CyviVik
{
    /// <summary>Keeps no positions: every read starts from the first item.</summary>
    public class NullLastIdService : ILastIdService
    {
        public void SetLastId(string source, long lastId)
        {
        }

        public long GetLastId(string source)
        {
            return 0;
        }
    }
}
