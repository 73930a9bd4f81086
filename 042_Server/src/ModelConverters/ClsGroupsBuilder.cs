/*
 * Converts a shared-model group into a clsGroup bound to the application data. BuildclsGroup is
 * the entry point: it maps members through BuildGroupMembersFromRequest, converts origin and type
 * strings via EnumConverter, and attaches the default policies for the group's name. The only
 * state held is the application data passed to each new clsGroup.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using Utilities;

namespace Server.ModelConverters
{
    public class ClsGroupsBuilder
    {
        private readonly clsApplicationData _applicationData;

        public ClsGroupsBuilder(clsApplicationData applicationData)
        {
            _applicationData = applicationData;
        }

        /// <summary>
        /// group and group.Members must be non-null, since Select throws on a null source.
        /// </summary>
        public clsGroup BuildclsGroup(SharedDataModels.Group group)
        {
            var clsGroup = new clsGroup(_applicationData)
            {
                GroupMembers = BuildGroupMembersFromRequest(group.Members, group.Origin),
                GroupNameAndType = new clsGroup.clsGroupNameAndType
                {
                    GroupGUID = group.Id,
                    GroupName = group.Name,
                    GroupOrigin = EnumConverter.ConvertStringToGroupOrigin(group.Origin),
                    GroupType = EnumConverter.ConvertStringToGroupType(group.Type)
                },
                GroupPolicies = BuildDefaultGroupPolicies(group.Name)
            };
            return clsGroup;
        }
        public static List<clsGroupPolicy> BuildDefaultGroupPolicies(string groupName)
        {
            // Each default policy name for the group becomes a policy marked LOADED, keeping the
            // order DefaultPolicies returns.
            return DefaultPolicies.Names(groupName)
                .Select(name => new clsGroupPolicy
                {
                    PolicyName = name,
                    PolicyStatus = PolicyState.LOADED
                })
                .ToList();
        }

        public List<clsGroup.clsGroupMember> BuildGroupMembersFromRequest(IEnumerable<SharedDataModels.Member> members,
            string groupOrigin)
        {
            // Every member gets the same why-added text, because it depends only on the group
            // origin.
            return members.Select(member => new clsGroup.clsGroupMember
            {
                MemberName = member.Identifier,
                MemberFilterType = ConvertStringToFilterType(member.FilterType),
                MemberWhyAdded = GenerateMemberWhyAddedFieldFromOrigin(groupOrigin)
            }).ToList();
        }

        public FilterType ConvertStringToFilterType(string filterType)
        {
            // A parse failure, such as null or an unknown name, falls back to DEVICE instead of
            // throwing.
            if (!Enum.TryParse(filterType, out FilterType parsedFilterType))
            {
                return FilterType.DEVICE;
            }
            return parsedFilterType;
        }

        private static string GenerateMemberWhyAddedFieldFromOrigin(string groupOrigin)
        {
            // A null or empty origin gives an empty string, and "X" gives "Imported from X".
            return string.IsNullOrEmpty(groupOrigin) ? "" : $"Imported from {groupOrigin}";
        }
    }
}
