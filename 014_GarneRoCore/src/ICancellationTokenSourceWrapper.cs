/*
 * Exposes a cancellation source's token, its cancelled state and a timed cancel.
 */
using System;
using System.Threading;

namespace GarneRo.Core
{
    public interface ICancellationTokenSourceWrapper
    {
        CancellationToken Token { get; }
        bool IsCancellationRequested { get; }
        void CancelAfter(TimeSpan timeSpan);
    }
}
