/*
 * Serves two connection-service endpoints: one reads policy properties for a group, the other
 * writes property values into groups' managed policies. Both reach a group's policies through the
 * injected IGroupPolicyFilter and then drop the ones the user may not access. Writes run every
 * check first, update all groups and then save once. The literal "ENTIRENETWORK" is compared as
 * that group's identifier.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using ConnectionServiceClient;
using Definitions;
using MsmProfiles;
using Newtonsoft.Json.Linq;
using Server.PolicyProfiles;
using Server.Services;

namespace Server.Controllers
{
	public class GroupPoliciesController
	{
		private readonly clsGroups _groups;
		private readonly clsPolicies _policies;
		private readonly IAccessRightsService _accessRights;
		private readonly IGroupPolicyFilter _groupPolicyFilter;

		public GroupPoliciesController(
			clsGroups groups,
			clsPolicies policies,
			IAccessRightsService accessRights,
			IGroupPolicyFilter groupPolicyFilter
		)
		{
			_groups = groups;
			_policies = policies;
			_accessRights = accessRights;
			_groupPolicyFilter = groupPolicyFilter;
		}

		[ConnectionServicePost("RetrievePolicies")]
		public ApiResponse RetrievePolicies(RequestContext context, string groupGuid, PoliciesRetrievalScheme scheme)
		{
			// Missing groups and inaccessible groups get the same message, so the response does
			// not reveal which case applied.
			if (GroupDoesntExist(groupGuid))
			{
				return ApiResponse.Failure("Invalid group guid");
			}

			if (!_accessRights.CanAccessGroup(context.User, groupGuid))
			{
				return ApiResponse.Failure("Invalid group guid");
			}

			if (PoliciesRetrievalSchemeValidator.SchemeIsNotValid(scheme))
			{
				return ApiResponse.Failure("Invalid scheme");
			}

			// There is one entry per scheme section, keyed by section name; ToDictionary throws
			// ArgumentException if two sections share a name.
			return ApiResponse.Successful(
				scheme.Sections.ToDictionary(section => section.Name,
					section => GetAccessibleFilteredPolicyPropertiesForGroup(context.User, groupGuid, section)),
				"Success", "response.success");
		}

		[ConnectionServicePost("ApplyPolicies")]
		public ApiResponse ApplyPolicies(RequestContext context, List<string> groupGuids, List<PolicyApplicatorDatum> policies)
		{
			// Checks run in a fixed order, and each one returns on the first failure. Nothing is
			// written until all of them pass, so a rejected request changes no group.
			if (groupGuids == null || !groupGuids.Any())
			{
				return ApiResponse.Failure("No groups selected to apply profile to");
			}

			if (MultipleGroupsSelectedIncludingEntireNetwork(groupGuids))
			{
				return ApiResponse.Failure("Cannot apply profile. Changes made to Entire Network override all other group policy settings.");
			}

			var nonExistingGroups = GroupsThatDoNotExist(groupGuids).ToList();
			if (nonExistingGroups.Any())
			{
				return ApiResponse.Failure("Could not find groups: ", GroupGuidCollection(nonExistingGroups));
			}

			var inaccessibleGroups = GroupsThatUserCannotAccess(context.User, groupGuids).ToList();
			if (inaccessibleGroups.Any())
			{
				return ApiResponse.Failure("Insufficient access rights to apply policy profile to groups: ",
					GroupGuidCollection(inaccessibleGroups));
			}

			if (PolicyApplicatorDatumValidator.PoliciesAreInvalid(policies))
			{
				return ApiResponse.Failure("Invalid properties");
			}

			var insufficientAccessToEditGroups = InsufficientAccessRightsToManage(context, groupGuids).ToList();
			if (insufficientAccessToEditGroups.Any())
			{
				return ApiResponse.Failure("Insufficient access rights to apply policy profile to groups: ",
					GroupGuidCollection(insufficientAccessToEditGroups));
			}

			// The result is the list of requested identifiers missing from a group, and an empty
			// list means every policy was found.
			var nonExistingPolicies = AllSpecifiedPoliciesExist(context, groupGuids, policies).ToList();
			if (nonExistingPolicies.Any())
			{
				return UnableToFindPoliciesResponse(context, nonExistingPolicies);
			}

			ApplyPropertyValuesToGroups(context.User, groupGuids, policies);
			
			return ApiResponse.Successful(null, "Successfully applied managed policies", "response.success");
		}

		private ApiResponse UnableToFindPoliciesResponse(RequestContext context, List<string> nonExistingPolicies)
		{
			string messagePrefix = GetMessagePrefix(context, nonExistingPolicies);
			var response = ApiResponse.Failure(messagePrefix + ": " + FormatList(nonExistingPolicies));
			// Data gives clients a fixed key plus the bare prefix and the unformatted identifier
			// list, alongside the human message such as "Could not find some managed policies:
			// 'a', 'b'".
			response.Data = JToken.FromObject(new
				{ key = "SOME_MANAGED_POLICIES_COULD_NOT_BE_FOUND", data = JToken.FromObject(new { message = messagePrefix, policies = nonExistingPolicies })})
				;
			return response;
		}

		private string GetMessagePrefix(RequestContext context, List<string> nonExistingPolicies)
		{
			// A requested policy can be missing from a group yet visible on the Entire Network
			// group, for example when the filter hides managed policies enabled there. That case
			// gets its own explanation.
			if (!PoliciesExistOnEntireNetwork(context, nonExistingPolicies))
			{
				return "Could not find some managed policies";
			}
			else
			{
				return $"Could not apply the profile as these policies are enabled on Entire Network";
			}
		}

		private bool PoliciesExistOnEntireNetwork(RequestContext context, List<string> nonExistingPolicies)
		{
			// Compares each accessible Entire Network policy's managed UUID, as a string, against
			// the missing identifiers; one match is enough.
			return AccessiblePoliciesForGroup(context.User, "ENTIRENETWORK").Any(p =>
				nonExistingPolicies.Any(np => np == p.ManagedPolicyUuid.ToString()));
		}

		private static bool MultipleGroupsSelectedIncludingEntireNetwork(List<string> groupGuids)
		{
			// ["ENTIRENETWORK"] alone passes, while ["g1", "ENTIRENETWORK"] fails.
			return groupGuids.Count > 1 && groupGuids.Any(g => g == "ENTIRENETWORK");
		}

		private static object GroupGuidCollection(List<string> inaccessibleGroups)
		{
			return new { groups = inaccessibleGroups };
		}

		private static string FormatList(IEnumerable<string> groupsThatDoNotExist)
		{
			// ["x", "y"] becomes "'x', 'y'", and an empty input gives an empty string.
			return string.Join(", ", groupsThatDoNotExist.Select(g => $"'{g}'"));
		}

		private IEnumerable<string> AllSpecifiedPoliciesExist(
			RequestContext context,
			IEnumerable<string> groupGuids,
			List<PolicyApplicatorDatum> policies
		)
		{
			// Checks groups in order and stops at the first one with gaps. Requesting A and B
			// where group 1 holds only A returns [B], and later groups are not examined.
			// Identifiers are compared as exact strings against ManagedPolicyUuid.ToString().
			var policyIds = policies.Select(p => p.Identifier).ToList();

			foreach (var guid in groupGuids)
			{
				var groupPolicyGuids = AccessiblePoliciesForGroup(context.User, guid).Select(gp => gp.ManagedPolicyUuid.ToString());
				var nonExistingPolicies = policyIds.Except(groupPolicyGuids).ToList();
				if (nonExistingPolicies.Any())
				{
					return nonExistingPolicies;
				}
			}

			return new List<string>();
		}

		private IEnumerable<string> InsufficientAccessRightsToManage(RequestContext context, IEnumerable<string> groupGuids)
		{
			var noAccessGroups = groupGuids.Where(guid => !_accessRights.CanManagePoliciesForGroup(context.User, guid)).ToList();
			return noAccessGroups.Any() ? noAccessGroups : new List<string>();
		}

		private void ApplyPropertyValuesToGroups(string user, List<string> groupGuids, IReadOnlyCollection<PolicyApplicatorDatum> policies)
		{
			groupGuids.ForEach(guid =>
			{
				// Only entries whose Type is exactly "Managed Policy" are applied; other entries
				// are ignored.
				var managedPolicyOptions = policies.Where(p => p.Type == "Managed Policy").ToList();
				
				ApplyPropertyValuesToGroup(user, managedPolicyOptions, guid);
			});

			// A single save follows the updates to all groups, rather than one save per group.
			SaveGroupChanges();
		}

		private void ApplyPropertyValuesToGroup(string user, List<PolicyApplicatorDatum> managedPolicyOptions, string guid)
		{
			managedPolicyOptions.ForEach(policyOption =>
			{
				// The group's accessible policies are fetched again for each option and matched on
				// the managed UUID string. An option with no match is skipped silently.
				clsGroupPolicy groupPolicy = AccessiblePoliciesForGroup(user, guid).Where(gp => gp.IsManagedPolicy).FirstOrDefault(gp => gp.ManagedPolicyUuid.ToString() == policyOption.Identifier);
				if (groupPolicy == null) return;

				groupPolicy.SetProperties(policyOption.Properties);
			});
		}

		private IEnumerable<string> GroupsThatDoNotExist(IReadOnlyCollection<string> groupGuids)
		{
			// Compares exact GUID strings against every group. Except also collapses duplicates,
			// so a missing GUID listed twice is reported once.
			var permittedGuids = _groups.Select(g => g.GroupNameAndType.GroupGUID);

			return groupGuids.Except(permittedGuids);
		}

		private IEnumerable<string> GroupsThatUserCannotAccess(string user, IReadOnlyCollection<string> groupGuids)
		{
			return groupGuids.Where(g => !_accessRights.CanAccessGroup(user, g));
		}

		private void SaveGroupChanges()
		{
			_groups.ChangesNeedSaving = true;
			_groups.SaveChanges();
		}

		private bool GroupDoesntExist(string groupGuid)
		{
			return !_groups.Any(group => group.GuidsMatch(groupGuid));
		}

		private IEnumerable<Dictionary<string, object>> GetAccessibleFilteredPolicyPropertiesForGroup(
			string user,
			string groupGuid,
			PoliciesRetrievalSchemeSection section
		)
		{
			// A GroupPolicy source filters group policies and then looks up their definitions. A
			// Policy source filters definitions and then maps them back to group policies. Any
			// other source leaves both lists empty, so the section comes back empty.
			var groupPolicies = AccessiblePoliciesForGroup(user, groupGuid);
			var filteredPolicies = new List<clsPolicy>();
			var filteredGroupPolicies = new List<clsGroupPolicy>();

			switch (section.Filter.Source)
			{
				case PoliciesRetrievalSchemeFilterSource.GroupPolicy:
					filteredGroupPolicies = groupPolicies.Filter(section.Filter).ToList();
					filteredPolicies = PoliciesForGroupPolicies(filteredGroupPolicies).ToList();
					break;

				case PoliciesRetrievalSchemeFilterSource.Policy:
					var policiesUserHasAccessTo = PoliciesForGroupPolicies(groupPolicies);
					filteredPolicies = FilterPolicies(policiesUserHasAccessTo, section.Filter).ToList();
					filteredGroupPolicies = groupPolicies.MatchingGroupPolicies(filteredPolicies).ToList();
					break;
			}
			
			// Each group policy is paired with the definition that has the same PolicyName, and
			// group policies without one are dropped. The section picks which properties to read
			// from each side, and the two dictionaries are merged into one entry.
			return filteredGroupPolicies.Select(groupPolicy => new {
					groupPolicy = groupPolicy,
					policy = filteredPolicies.FirstOrDefault(g => g.PolicyName == groupPolicy.PolicyName)
				})
				.Where(a => a.policy != null)
				.Select(a => new { a.groupPolicy, a.policy, groupPolicyProperties = a.groupPolicy.GetProperties(section.SectionProperties("groupPolicy")) })
				.Select(a => new { a.groupPolicy, a.groupPolicyProperties, otherPolicyProperties = a.policy.GetProperties(section.SectionProperties("policy")) })
				.Select(a => a.groupPolicyProperties.Merge(a.otherPolicyProperties));
		}

		private List<clsGroupPolicy> AccessiblePoliciesForGroup(string user, string groupGuid)
		{
			// Runs the group through the injected filter and then removes policies the user may
			// not access. The list is materialised so callers can enumerate it repeatedly.
			return GroupPoliciesForGroup(groupGuid)
				.Where(p => _accessRights.CanAccessPolicy(user, p))
				.ToList();
		}

		private IEnumerable<clsGroupPolicy> GroupPoliciesForGroup(string groupGuid)
		{
			clsGroup group = GetGroupForGuid(groupGuid);
			return _groupPolicyFilter.Filter(group);
		}

		private IEnumerable<clsPolicy> PoliciesForGroupPolicies(IEnumerable<clsGroupPolicy> groupPolicies)
		{
			// Names that FindPolicy cannot resolve are dropped rather than yielding nulls.
			return groupPolicies.Select(gp => _policies.FindPolicy(gp.PolicyName)).Where(p => p != null);
		}

		private clsGroup GetGroupForGuid(string groupGuid)
		{
			return _groups.CopyOfGroupList.FirstOrDefault(group => group.GuidsMatch(groupGuid));
		}

		private static IEnumerable<clsPolicy> FilterPolicies(IEnumerable<clsPolicy> policies, PoliciesRetrievalSchemeFilter filter)
		{
			return policies.Where(policy => policy.MatchesFilter(filter));
		}
	}
}
