/*
 * Keeps the set of route names this client has registered as supported. If a marker file named
 * UseAutomaticLessonStart.txt exists in the application base directory, registration skips any
 * route whose name contains "lessons" in any case.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using log4net;

namespace ConnectionServiceClient.Services
{
    public class BoundRoutesService : IBoundRoutesService
    {
        private readonly HashSet<string> _routes = new HashSet<string>();
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public void RegisterRoute(string route)
        {
            var notifierPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UseAutomaticLessonStart.txt");
            // The marker file is checked on every call, so adding or deleting it affects later
            // registrations without a restart.
            if (File.Exists(notifierPath) && route.ToLower().Contains("lessons"))
            {
                Log.InfoFormat("Removing supported route: {0}", route);
                return;
            }
            _routes.Add(route);
        }

        public void ReleaseRoute(string route)
        {
            _routes.Remove(route);
        }

        /// <summary>
        /// Returns the live set, not a copy, so changes made by callers alter the registered
        /// routes.
        /// </summary>
        public HashSet<string> GetBoundRoutes() => _routes;
    }
}
