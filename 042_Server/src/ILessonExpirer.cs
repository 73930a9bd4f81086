/*
 * Starts and stops a lesson expiry thread, and runs an expiry check on demand.
 */
namespace Server
{
    public interface ILessonExpirer
    {
        void StartThread();
        void StopThread();
        void TestExpiryNow();
    }
}
