using System;
using System.Threading;

namespace TaltetraCommon
{
    public static class modTimeLock
    {
        /// <summary>
        /// Monitor lock that gives up after a timeout instead of waiting for ever; the lock is
        /// released when the returned object is disposed (Using / using).
        /// </summary>
        public sealed class TimedLock : IDisposable
        {
            private const int DefaultTimeoutSeconds = 10;

            private object m_Target;

            private TimedLock(object target)
            {
                m_Target = target;
            }

            public static TimedLock Lock(object target)
            {
                return Lock(target, DefaultTimeoutSeconds);
            }

            /// <summary>
            /// Waits at most timeoutSeconds for the lock; throws LockTimeoutException when it is
            /// still held elsewhere.
            /// </summary>
            public static TimedLock Lock(object target, int timeoutSeconds)
            {
                if (!Monitor.TryEnter(target, TimeSpan.FromSeconds(timeoutSeconds)))
                {
                    throw new LockTimeoutException();
                }
                return new TimedLock(target);
            }

            public void Dispose()
            {
                object target = Interlocked.Exchange(ref m_Target, null);
                if (target != null)
                {
                    Monitor.Exit(target);
                }
            }
        }

        public class LockTimeoutException : Exception
        {
            public LockTimeoutException() : base("Timeout waiting for lock")
            {
            }
        }
    }
}
