/*
 * Adds an extension that pairs a database Capture with the ID of its source database, delegating
 * to DatabaseIndexedCapture.FromCapture.
 */
using Data.Models;
using Data.PseudoModels;
using Capture = Data.Models.Capture;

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
