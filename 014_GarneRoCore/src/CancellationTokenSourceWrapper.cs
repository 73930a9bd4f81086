/*
 * Wraps a CancellationTokenSource behind ICancellationTokenSourceWrapper and exposes its token,
 * its cancellation state and delayed cancellation.
 */
using System;
using System.Threading;

namespace GarneRo.Core
{
    public class CancellationTokenSourceWrapper : ICancellationTokenSourceWrapper
    {
        private readonly CancellationTokenSource _source;
        public CancellationToken Token => _source.Token;

        public bool IsCancellationRequested => _source.IsCancellationRequested;

        public CancellationTokenSourceWrapper()
        {
            _source = new CancellationTokenSource();
        }

        /// <summary>
        /// After the span elapses, the source cancels and the token reports that cancellation was
        /// requested.
        /// </summary>
        public void CancelAfter(TimeSpan timeSpan)
        {
            _source.CancelAfter(timeSpan);
        }
    }
}
