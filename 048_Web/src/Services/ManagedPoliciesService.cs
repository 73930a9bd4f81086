/*
 * Projects the server's loaded managed policies into ManagedPolicyInfo models for
 * ManagedPoliciesController.
 */
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using CyviVik;
using PolicyEngine;
using Web.Models;

namespace Web.Services
{
    internal class ManagedPoliciesService : IManagedPoliciesService
    {
        /// <summary>
        /// Captured when the service is built, which Unity's default registration does per
        /// resolution. Each GetManagedPolicies call then reads the current policy list lazily.
        /// </summary>
        private readonly clsApplicationData _applicationData = TaltetraServerInstance.TaltetraServer.ApplicationData;

        public IEnumerable<ManagedPolicyInfo> GetManagedPolicies()
        {
            return _applicationData.ManagedPolicies.Policies.Select(p =>
                new ManagedPolicyInfo
                {
                    Name = p.Name,
                    Version = p.Version,
                    FormatVersion = p.FormatVersion,
                    GUID = p.Uuid
                });
        }
    }
}
