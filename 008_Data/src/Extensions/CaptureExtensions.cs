using Data.Models;
using Data.PseudoModels;

namespace Data.Extensions
{
    public static class CaptureExtensions
    {
        public static DatabaseIndexedCapture ToIndexedCapture(this Capture capture, long databaseId)
        {
            return DatabaseIndexedCapture.FromCapture(capture, databaseId);
        }
    }
}
