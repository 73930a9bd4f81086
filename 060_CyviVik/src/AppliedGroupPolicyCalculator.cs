using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using Server.Services;

namespace CyviVik
{
    /// <summary>
    /// The value of a setting for a client in the named groups: groups count in their order in the group list (the first
    /// that sets it wins); ignoring that priority, any group that allows it wins.
    /// </summary>
    public class AppliedGroupPolicyCalculator : IAppliedGroupPolicyCalculator
    {
        private readonly clsGroups _groups;
        private readonly clsPolicies _policies;

        public AppliedGroupPolicyCalculator(clsGroups groups, clsPolicies policies)
        {
            _groups = groups;
            _policies = policies;
        }

        public string CalculateAppliedPolicy(GroupSettingType settingType, IList<string> groupNames, bool ignoreGroupPriority)
        {
            var values = _groups.Where(g => groupNames.Contains(g.Name))
                .SelectMany(g => g.GroupPolicies.Where(p => p.PolicyStatus == PolicyState.Enabled))
                .Select(p => _policies.FindPolicy(p.PolicyName)?.SettingsList?.FirstOrDefault(s => s.SettingType == settingType))
                .Where(s => s != null).Select(s => s.SettingParamaters).ToList();
            return ignoreGroupPriority ? values.FirstOrDefault(v => v != null && v.StartsWith("Yes")) ?? values.FirstOrDefault() : values.FirstOrDefault();
        }
    }
}
