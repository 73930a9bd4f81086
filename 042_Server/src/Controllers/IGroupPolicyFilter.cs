/*
 * Returns the group policies an implementation selects for a group.
 */
using System.Collections.Generic;
using ApplicationDataDLL;

namespace Server.Controllers
{
    public interface IGroupPolicyFilter
    {
        IEnumerable<clsGroupPolicy> Filter(clsGroup group);
    }
}
