/*
 * Forwards group changes to delegates supplied by the caller: adding groups, removing groups by
 * GUID, and adding or removing members of a named group. Each call also passes the identity string
 * given at construction. Adding groups additionally serialises them with GroupsDataMessage and
 * passes both the list and that text. GroupsDataMessage joins each group's string form with
 * GroupDelim and ends the message with PermissionsDelim. The access-rights delegate is only stored
 * and exposed as a property.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using log4net;

namespace Server
{
    public class GroupsInjector
    {
        private readonly Action<IEnumerable<clsGroup>, string, string> _addGroupsFunc;
        private readonly Action<IEnumerable<string>, string> _removeGroupsFunc;
        private readonly Action<string, IEnumerable<clsGroup.clsGroupMember>, string> _removeGroupMembersFunc;
        private readonly Action<string, IEnumerable<clsGroup.clsGroupMember>, string> _addGroupMembersFunc;
        private readonly string _whoAmI;
        /// <summary>
        /// Exposed for callers to invoke directly; no method of this class calls it.
        /// </summary>
        public Action<IEnumerable<clsAccessRight2>> AddAccessRights { get; }

        public const char AccessRightsDelim = '\u0001';
        public const char GroupDelim = '\u0002';
        public const char PermissionsDelim = '\u0006';

        public GroupsInjector(Action<IEnumerable<clsGroup>, string, string> addGroupsFunc, Action<IEnumerable<clsAccessRight2>> addAccessRights
                             , Action<IEnumerable<string>, string> removeGroups,Action<string,IEnumerable<clsGroup.clsGroupMember>,string> removeGroupMembersFunc
                             , Action<string, IEnumerable<clsGroup.clsGroupMember>, string> addGroupMembersFunc, string whoAmI)
        {
            _removeGroupsFunc = removeGroups;
            _addGroupsFunc = addGroupsFunc;
            _removeGroupMembersFunc = removeGroupMembersFunc;
            _addGroupMembersFunc = addGroupMembersFunc;
            _whoAmI = whoAmI;
            AddAccessRights = addAccessRights;
        }

        public void AddGroups(IEnumerable<clsGroup> groups)
        {
            // Materialising once means the list handed to the delegate and the serialised string
            // come from the same single enumeration of the source.
            var groupsAsList = groups.ToList();
            var dataString = GroupsDataMessage.Build(groupsAsList);
            
            // The delegate receives the groups, their serialised text and the identity string, in
            // that order.
            _addGroupsFunc.Invoke(groupsAsList, dataString, _whoAmI);
        }

        public void RemoveGroups(IEnumerable<string> groupGuids)
        {
            _removeGroupsFunc.Invoke(groupGuids,_whoAmI);
        }

        public void RemoveGroupMembers(string groupName,IEnumerable<clsGroup.clsGroupMember> groupMembers)
        {
            _removeGroupMembersFunc.Invoke(groupName,groupMembers,_whoAmI);
        }
        public void AddGroupMembers(string groupName, IEnumerable<clsGroup.clsGroupMember> groupMembers)
        {
            _addGroupMembersFunc.Invoke(groupName, groupMembers, _whoAmI);
        }

    }
}

namespace Server
{
    public class GroupsDataMessage
    {
        public const char AccessRightsDelim = '\u0001';
        public const char GroupDelim = '\u0002';
        public const char PermissionsDelim = '\u0006';

        public static string Build(IEnumerable<clsGroup> groupsAsList)
        {
            // Example: groups whose string forms are 'a' and 'b' give 'a' + GroupDelim + 'b' +
            // PermissionsDelim. An empty list gives PermissionsDelim alone.
            return AddPermissionsToMessage(AddGroupsToMessage(groupsAsList));
        }

        private static string AddGroupsToMessage(IEnumerable<clsGroup> groupsAsList)
        {
            return string.Join(GroupDelim.ToString(), groupsAsList.Select(group => group.GroupAsString()));
        }

        private static string AddPermissionsToMessage(string message)
        {
            return $"{message}{PermissionsDelim}";
        }
    }
}
