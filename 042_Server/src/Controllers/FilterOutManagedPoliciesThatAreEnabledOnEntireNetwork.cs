/*
 * Removes a group's managed policies that the Entire Network group has switched on, so that such a
 * policy appears only at network level. The Entire Network group itself passes through unfiltered.
 * Each Filter call fetches the network's policy list again through the supplied delegate.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using Definitions;

namespace Server.Controllers
{
	public class FilterOutManagedPoliciesThatAreEnabledOnEntireNetwork: IGroupPolicyFilter
	{
		private readonly Func<List<clsGroupPolicy>> _getEntireNetworkGroupPolicies;

		public FilterOutManagedPoliciesThatAreEnabledOnEntireNetwork(
			Func<List<clsGroupPolicy>> getEntireNetworkGroupPolicies
		)
		{
			_getEntireNetworkGroupPolicies = getEntireNetworkGroupPolicies;
		}

		public IEnumerable<clsGroupPolicy> Filter(clsGroup group)
		{
			if (group.GroupNameAndType.GroupType == GroupType.EntireNetwork)
			{
				return group.GroupPolicies;
			}
			
			var entireNetworkGroupPolicies = _getEntireNetworkGroupPolicies();
			return group.GroupPolicies.Where(gp => GroupPolicyShouldBeRetained(gp, entireNetworkGroupPolicies));
		}

		private static bool GroupPolicyShouldBeRetained(
			clsGroupPolicy groupPolicy,
			IEnumerable<clsGroupPolicy> entireNetworkGroupPolicies
		)
		{
			if (!groupPolicy.IsManagedPolicy) return true;

			// Matching is by managed policy UUID. The policy is kept when the network has no
			// counterpart or when that counterpart's status is Off.
			var entireNetworkEquivalentPolicy = entireNetworkGroupPolicies.FirstOrDefault(gp =>
				gp.ManagedPolicyUuid == groupPolicy.ManagedPolicyUuid);

			if (entireNetworkEquivalentPolicy == null) return true;

			return entireNetworkEquivalentPolicy.PolicyStatus == PolicyState.Off;
		}
	}
}
