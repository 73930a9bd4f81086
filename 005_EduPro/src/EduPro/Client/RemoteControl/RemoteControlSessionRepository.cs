/*
 * Keeps desktop sessions by connection id in a dictionary guarded by one lock, so the listener,
 * which adds entries, and relay threads, which look them up and remove them, can share it. Each
 * method except Clear catches dictionary exceptions, logs them, and reports failure instead of
 * throwing.
 */
using System.Collections.Generic;
using log4net;
using static System.Reflection.MethodBase;

namespace EduPro.Client.RemoteControl
{
    public class RemoteControlSessionRepository
    {
        private static readonly ILog Log = LogManager.GetLogger(GetCurrentMethod().DeclaringType);
        private readonly Dictionary<string, IDesktopSession> _desktopSessions;
        private readonly object _sessionLock = new object();

        public RemoteControlSessionRepository()
        {
            _desktopSessions = new Dictionary<string, IDesktopSession>();
        }


        public void Add(string connectionId, IDesktopSession session)
        {
            lock (_sessionLock)
            {
                try
                {
                    // A duplicate or null connectionId throws inside Add and is only logged, so
                    // the existing entry stays and the caller isn't told.
                    _desktopSessions.Add(connectionId, session);
                }
                catch (System.Exception e)
                {
                    Log.ErrorFormat("Cannot add session for: {0}. Exception: {1}", connectionId, e);
                }
            }
        }

        public bool TryGet(string connectionId, out IDesktopSession session)
        {
            lock (_sessionLock)
            {
                try
                {
                    // A null connectionId throws here and ends up as a false result with a null
                    // session.
                    var result = _desktopSessions.TryGetValue(connectionId, out session);
                    if (!result)
                    {
                        Log.InfoFormat("Could not find session for connection id: {0}", connectionId);
                    }

                    return result;
                }
                catch (System.Exception e)
                {
                    Log.ErrorFormat("Cannot get session for: {0}. Return null session. Exception: {1}", connectionId,
                        e);
                    session = null;
                    return false;
                }
            }
        }

        /// <summary>
        /// Returns the removed session, or null when the id is absent or null.
        /// </summary>
        public IDesktopSession Remove(string connectionId)
        {
            lock (_sessionLock)
            {
                try
                {
                    if (_desktopSessions.TryGetValue(connectionId, out var session))
                    {
                        _desktopSessions.Remove(connectionId);
                        return session;
                    }

                    return null;
                }
                catch (System.Exception e)
                {
                    Log.ErrorFormat("Cannot remove session for: {0}. Return null session. Exception: {1}", connectionId,
                        e);
                    return null;
                }
            }
        }

        /// <summary>
        /// Drops every entry without calling anything on the sessions.
        /// </summary>
        public void Clear()
        {
            lock (_sessionLock)
            {
                _desktopSessions.Clear();
            }
        }
    }
}
