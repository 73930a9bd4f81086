/*
 * Decides log-viewer access from a map of names to flags.
 */
using System;
using System.Collections.Generic;

namespace Web
{
    public class PermissionsChecker
    {
        public bool CanAccessLogs(string user, IDictionary<string, bool> permissions)
        {
            if (user == null || permissions == null) { throw new ArgumentNullException(); }

            // A user absent from the map is refused just like one mapped to false. Null arguments
            // throw instead.
            return permissions.TryGetValue(user, out var permission) && permission;
        }
    }
}
