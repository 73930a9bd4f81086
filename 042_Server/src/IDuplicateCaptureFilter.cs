/*
 * Decides whether a client capture log entry should be logged.
 */
using DorsaTra.DataAccess.DTO;

namespace Server
{
    public interface IDuplicateCaptureFilter
    {
        bool ShouldLogCapture(ClientLog log);
    }
}
