
/*
 * Stores and reads the last id recorded for each named source.
 */
namespace Server.Data
{
    public interface ILastIdService
    {
        void SetLastId(string source, long lastId);

        long GetLastId(string source);
    }
}
