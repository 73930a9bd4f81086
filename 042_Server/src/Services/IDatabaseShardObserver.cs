using Data;
using DataAccessLayer;
using Server.Data;

namespace Server.Services
{
    public interface IDatabaseShardObserver
    {
        void OnNewDataSource();
        void OnDatasourceRemoved();
    }
}
