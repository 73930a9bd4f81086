/*
 * Returns the names of the managed policies held by the application data given at construction;
 * Select is deferred, so the policies are read when the result is enumerated.
 */
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;

namespace Server.Services
{
    public class PoliciesService : IPoliciesService
    {
        private clsApplicationData AppData { get; }

        public PoliciesService(clsApplicationData appData)
        {
            AppData = appData;
        }

        public IEnumerable<string> GetManagedPolicies()
        {
            return AppData.ManagedPolicies.Policies.Select(p => p.Name);
        }
    }
}
