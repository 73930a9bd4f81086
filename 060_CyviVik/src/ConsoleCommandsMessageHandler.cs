using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ApplicationDataDLL;
using Server;
using Server.Controllers;
using Server.Services;
using TaltetraCommon;

namespace CyviVik
{
    /// <summary>
    /// The console commands that the console's pages (043), 042's services and 039's profiles send to the server:
    /// a group's action-list items (lock, internet off, ...), the mail server settings a profile applies, the data
    /// broker client's status and certificate, the groups and policies the console caches, the members added to or
    /// removed from a group (042's ManageController, LessonExpirer), and the commands echoed to chosen clients.
    /// </summary>
    public class ConsoleCommandsMessageHandler : IMessageHandlerProvider
    {
        private const char ParamTag = (char)1;
        private const char CmdTag = (char)2;

        private readonly clsApplicationData _appData;
        private readonly IMessageHandler _messageHandler;
        private readonly IClients _clients;
        private readonly Func<InsightReporting> _reporting;
        private readonly Action<clsGroup> _groupChanged;

        public ConsoleCommandsMessageHandler(clsApplicationData appData, IMessageHandler messageHandler, IClients clients, Func<InsightReporting> reporting, Action<clsGroup> groupChanged)
        {
            _appData = appData;
            _messageHandler = messageHandler;
            _clients = clients;
            _reporting = reporting;
            _groupChanged = groupChanged;
            // ECHO "ECHO\x01\x01ids\x01COMMAND\x01who\x02data" (042's open url, log on, send message): COMMAND with the data to the clients of the comma-separated ids
            messageHandler.RegisterClientMessageHandler("ECHO", ClientAuthLevel.Console, (args, data) =>
            {
                foreach (var id in args[2].Split(',').Where(i => int.TryParse(i, out _)).Select(int.Parse))
                    _clients.GetClientById(id)?.SendMessageToClient(args[3], data);
            });
        }

        public IDictionary<string, Func<string, string>> GetMessageHandlers() =>
            new Dictionary<string, Func<string, string>>
            {
                { "ADDPOLICYITEM", d => ChangeActionList("ADDPOLICYITEM", d, true) },
                { "REMOVEPOLICYITEM", d => ChangeActionList("REMOVEPOLICYITEM", d, false) },
                { "SETTINGS_MAILSERVERSETTINGS", SaveMailServerSettings },
                { "GET_DATABROKERCLIENT_STATUS", DataBrokerClientStatus },
                { "SAVE_DATABROKERCLIENT_CREDENTIALS", SaveDataBrokerClientCredentials },
                { "START_DATABROKERCLIENT", d => { _reporting()?.ImportCertificateInfo(); return ""; } },
                { "STOP_DATABROKERCLIENT", d => { _reporting()?.StopBrokerClient(); return ""; } },
                { "GetGroupListAsString", d => string.Join(ParamTag.ToString(), _appData.Groups.CopyOfGroupList.Select(g => g.GroupNameAndType.GroupName)) },
                { "GETGROUPSLIST", d => clsXMLSerialise.Serialise(_appData.Groups.CopyOfGroupList, null) },
                { "GetPolicyList", d => string.Join(ParamTag.ToString(), _appData.Policies.CopyOfPolicyList.Select(p => p.PolicyName)) },
                { "ADDGROUPMEMBERS", d => ChangeGroupMembers("ADDGROUPMEMBERS", d, (g, m) => g.GroupMembers.AddRange(m)) },
                { "REMOVEGROUPMEMBERS", d => ChangeGroupMembers("REMOVEGROUPMEMBERS", d, RemoveMembers) }
            };

        // "<group Action List>\x02item XML": the item of that action type is added to or removed from the group's action list
        private string ChangeActionList(string command, string data, bool add)
        {
            var parts = data.Split(CmdTag);
            var item = clsXMLSerialise.DeSerialise<clsActionListItem>(parts[1]);
            var policies = _appData.Policies;
            var policy = policies.FindPolicy(parts[0]);
            if (policy == null)
            {
                if (!add)
                    return "";
                policy = new clsPolicy { PolicyName = parts[0] };
                policies.Add(policy);
            }

            lock (policy.ActionsList)
            {
                if (add && policy.ActionsList.All(i => i.ActionType != item.ActionType))
                    policy.ActionsList.Add(item);
                else if (!add)
                    policy.ActionsList.RemoveAll(i => i.ActionType == item.ActionType);
            }

            policies.SaveChanges();
            _messageHandler.NotifyAllClients(command, data);
            return "";
        }

        // server address, SMTP port, account name, password, sender, TLS/SSL: as 039's profile scheme maps them
        private string SaveMailServerSettings(string data)
        {
            var values = data.Split(ParamTag);
            var mail = _appData.TaltetraSettings.EmailsServerSettings;
            mail.ServerAddress = values[0];
            mail.Port = int.Parse(values[1]);
            mail.Username = values[2];
            mail.Password = values[3];
            mail.MailFrom = values[4];
            mail.UseSSLEncryption = bool.Parse(values[5]);
            _appData.SaveSettings();
            return "OK";
        }

        // "status\x01message" as 043's Insight page reads it
        private string DataBrokerClientStatus(string data)
        {
            var status = _reporting()?.BrokerClientStatus;
            return status == null ? "" : status.StatusCode.ToString() + ParamTag + status.Message;
        }

        // "certificate path\x01password": written where the reporting's certificate importer reads it
        private string SaveDataBrokerClientCredentials(string data)
        {
            var values = data.Split(ParamTag);
            File.WriteAllLines(Path.Combine(_appData.DataFolder, InsightReporting.CertificateInfoFileName),
                new[] { "Write data broker client certificate information as: certificate_filename, password", values[0] + ", " + values[1] });
            return "";
        }

        // "group name\x01members XML": as 042's ManageController and LessonExpirer send it; the clients are told the same
        private string ChangeGroupMembers(string command, string data, Action<clsGroup, List<clsGroup.clsGroupMember>> change)
        {
            var separator = data.IndexOf(ParamTag);
            if (ChangeGroup(_appData.Groups, data.Substring(0, separator), g => change(g, clsXMLSerialise.DeSerialise<List<clsGroup.clsGroupMember>>(data.Substring(separator + 1))), _groupChanged))
                _messageHandler.NotifyAllClients(command, data);
            return "";
        }

        /// <summary>Changes the group of that name, saves the groups and tells changed; false when there is no such group.</summary>
        internal static bool ChangeGroup(clsGroups groups, string groupName, Action<clsGroup> change, Action<clsGroup> changed)
        {
            var group = groups.GroupFromGuid(groups.GroupGuidFromName(groupName));
            if (group == null)
                return false;
            change(group);
            groups.SaveChanges();
            changed(group);
            return true;
        }

        /// <summary>Removes the group's members that one of members matches by name and filter type.</summary>
        internal static void RemoveMembers(clsGroup group, IEnumerable<clsGroup.clsGroupMember> members)
        {
            group.GroupMembers.RemoveAll(e => members.Any(r => r.MemberName == e.MemberName && r.MemberFilterType == e.MemberFilterType));
        }
    }
}
