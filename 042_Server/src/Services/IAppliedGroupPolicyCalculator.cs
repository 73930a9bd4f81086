using System.Collections.Generic;
using ApplicationDataDLL;

namespace Server.Services
{
    public interface IAppliedGroupPolicyCalculator
    {
        string CalculateAppliedPolicy(GroupSettingType settingType, IList<string> groupNames, bool ignoreGroupPriority);
    }
}
