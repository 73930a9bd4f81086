using System.Collections.Generic;
using Web.Models;

namespace Web.Services
{
    public interface IManagedPoliciesService
    {
        IEnumerable<ManagedPolicyInfo> GetManagedPolicies();
    }
}
