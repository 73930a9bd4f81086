/*
 * Suppresses repeated capture logs. Each capture log is reduced to an identifier of computer name,
 * username and trigger term, then checked against an expiring set. A repeat whose earlier entry is
 * still live is not logged. Logs of any other type always pass.
 */
using ApplicationDataDLL;
using Definitions;
using DorsaTra.DataAccess.DTO;
using msm.Services;

namespace Server
{
    public interface IDuplicateCaptureFilter
    {
        bool ShouldLogCapture(ClientLog log);
    }

    public class DuplicateCaptureFilter : IDuplicateCaptureFilter
    {
        private readonly IExpiringDataSet<ViolationLogIdentifier> _violationEntries;
        /// <summary>
        /// The lock is static, so the check-then-store sequence is atomic across every instance of
        /// this filter.
        /// </summary>
        private static readonly object Lock = new object();

        public DuplicateCaptureFilter(IExpiringDataSet<ViolationLogIdentifier> violationEntries)
        {
            _violationEntries = violationEntries;
        }

        public bool ShouldLogCapture(ClientLog log)
        {
            if (log.LogData.LogType != LogType.Capture)
            {
                return true;
            }
            var entry = log.ToLogIdentifier();
            lock (Lock)
            {
                // No other thread can store the same identifier between this check and StoreEntry
                // through this filter. So two simultaneous identical captures yield only one true.
                if (_violationEntries.CheckEntryAlreadyPresent(entry))
                {
                    return false;
                }
                // Storing happens only on a miss, so the expiry window runs from the first logged
                // capture, not from the latest suppressed repeat.
                _violationEntries.StoreEntry(entry);
                return true;
            }
        }
    }

    public static class ClientLogsExtensions
    {
        public static ViolationLogIdentifier ToLogIdentifier(this ClientLog log)
        {
            var res = new ViolationLogIdentifier
            {
                ComputerName = log.LogData.ComputerName,
                Username = log.Username,
                CaptureTerm = log.LogData.ViolationTrigger
            };
            return res;
        }
    }
}
