/*
 * Finds the first group, in the collection's order, that lists a policy with the same name as the
 * given policy, or null if none does. Matching is by policy name only.
 */
using System.Linq;
using ApplicationDataDLL;

namespace Server
{
    public interface IPolicyToGroupFinder
    {
        clsGroup FindGroup(clsPolicy policy);
    }

    public class PolicyToGroupFinder : IPolicyToGroupFinder
    {
        private readonly clsGroups _groups;

        public PolicyToGroupFinder(clsGroups groups)
        {
            _groups = groups;
        }

        public clsGroup FindGroup(clsPolicy policy)
        {
            return _groups.Where(group => group.GroupPolicies.Any(groupPolicy => groupPolicy.PolicyName == policy.PolicyName)).FirstOrDefault();
        }
    }
}
