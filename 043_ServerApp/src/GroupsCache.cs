/*
 * Refreshes the shared group data from the server on a background task. The download is skipped
 * when the server's groups hash matches the last one applied.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading.Tasks;
using ApplicationDataDLL;
using TaltetraCommon;
using log4net;

namespace ServerApp;
public class GroupsCache
{
    private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

    private readonly Func<string, string?> _sendMessage;
    private readonly clsApplicationData _applicationData;
    /// <summary>
    /// Hash of the last group list that was fully applied. It is updated only after a successful
    /// load, so a failed load is retried on the next call.
    /// </summary>
    private string _groupsHash = "";

    public GroupsCache(Func<string, string?> sendMessage, clsApplicationData applicationData)
    {
        _sendMessage = sendMessage;
        _applicationData = applicationData;
    }

    public Task UpdateCache() =>
        Task.Run(() =>
        {
            var groupsHash = _sendMessage("GET_GROUPS_HASH");
            if (groupsHash != _groupsHash)
            {
                // Group names are replaced before the detailed list is checked, so they change
                // even when the steps below return early.
                _applicationData.GroupsList = _sendMessage("GetGroupListAsString").Split('\x01');
                var groupsString = _sendMessage("GETGROUPSLIST");
                if (string.IsNullOrEmpty(groupsString))
                {
                    Log.Warn("UpdateGroupsFromServer: No groups available from server");
                    return;
                }

                // A null or empty reply and a failed deserialisation both return early and leave
                // the stored hash unchanged.
                var groupList = clsXMLSerialise.DeSerialise<List<clsGroup>>(groupsString);
                if (groupList == null)
                {
                    Log.Warn("UpdateGroupsFromServer: Group data from server invalid");
                    return;
                }

                _applicationData.Groups.SetGroupsList(groupList);
                _groupsHash = groupsHash!;
            }
        });
}
