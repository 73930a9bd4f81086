using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ApplicationDataDLL;
using Definitions;
using DorsaTra;
using EduPro.Client;
using msm.Services;
using Newtonsoft.Json;
using PolicyEngine;
using Server;
using Server.Email;
using Server.Services;

namespace CyviVik
{
    /// <summary>
    /// The clients' logs, as 050 forwards them from ChromeOS clients: CAPTURE "Severity\bTerm\bUrl\bTitle" (a policy term
    /// matched) and LOGWEBSITE "Url\bTitle" become the client's clsLog records, kept in the log warehouse when it runs and
    /// linked to the client's groups. A capture's e-mail actions, those of its managed policy and of the client's groups
    /// (040's GroupActions, as JSON in a group's PerformGroupActionsForPolicy setting), queue its alert on the e-mail alerts.
    /// </summary>
    public class ClientLogsMessageHandler : ITcpMessageHandlerProvider
    {
        private const char FieldTag = '\b';
        private const char AlertTag = (char)3;
        private static readonly TimeSpan DuplicateCaptureWindow = TimeSpan.FromMinutes(5);

        private readonly Clients _clients;
        private readonly clsApplicationData _appData;
        private readonly ClientsInGroupsProvider _clientsInGroups;
        private readonly AppliedGroupPolicyCalculator _groupSettings;
        private readonly Func<AccessProxy> _warehouse;
        private readonly Func<IEmailAlerts> _emailAlerts;
        private readonly IDuplicateCaptureFilter _duplicates = new DuplicateCaptureFilter(
            new ExpiringDataSet<ViolationLogIdentifier>(new GarneRo.Core.TimeProvider(), DuplicateCaptureWindow, new ViolationLogIdentifierEqualityComparer()));

        public ClientLogsMessageHandler(Clients clients, clsApplicationData appData, ClientsInGroupsProvider clientsInGroups, AppliedGroupPolicyCalculator groupSettings, Func<AccessProxy> warehouse, Func<IEmailAlerts> emailAlerts)
        {
            _clients = clients;
            _appData = appData;
            _clientsInGroups = clientsInGroups;
            _groupSettings = groupSettings;
            _warehouse = warehouse;
            _emailAlerts = emailAlerts;
        }

        public IDictionary<string, MessageHandler> MessageHandlers => new Dictionary<string, MessageHandler>
        {
            ["CAPTURE"] = new MessageHandler { AuthLevel = ClientAuthLevel.Workstation, Handler = (client, data) => Capture(client.ClientId, data.Split(FieldTag)) },
            ["LOGWEBSITE"] = new MessageHandler { AuthLevel = ClientAuthLevel.Workstation, Handler = (client, data) =>
                Keep(client.ClientId, new clsLog { LogType = LogType.WebsiteLog, WebsiteURL = data.Split(FieldTag)[0] }, null) }
        };

        private void Capture(int clientId, string[] fields)
        {
            Enum.TryParse(fields[0], true, out SeverityLevel severity);
            var term = fields.ElementAtOrDefault(1) ?? "";
            var policy = new PolicyTester().Test(_appData.ManagedPolicies, term).FirstOrDefault()?.ManagedPolicy;
            var log = new clsLog
            {
                LogType = LogType.Capture, ViolationSeverityLevel = (int)severity, ViolationTrigger = term, ViolationReason = term,
                WebsiteURL = fields.ElementAtOrDefault(2) ?? "", WindowCaption = fields.ElementAtOrDefault(3) ?? "", ViolationPolicyName = policy?.Name ?? ""
            };
            Keep(clientId, log, new CaptureContext { PolicyName = policy?.Name, PolicyGuid = policy?.Uuid, Severity = severity });
        }

        private void Keep(int clientId, clsLog log, CaptureContext capture)
        {
            var client = _clients.GetClientById(clientId);
            var warehouse = _warehouse();
            if (client == null || warehouse == null)
                return;
            var groups = _clientsInGroups.ClientGroups(client).ToList();
            if (capture != null)
                foreach (var actions in groups.Select(g => _groupSettings.CalculateAppliedPolicy(GroupSettingType.PerformGroupActionsForPolicy, new[] { g.Name }, false)).Where(a => a != null))
                    new GroupActionsForPolicyCommand(JsonConvert.DeserializeObject<GroupActions>(actions), log, capture).Execute();
            var now = DateTime.Now;
            log.ComputerName = client.ComputerName;
            log.DateTimeStamp = now.ToString("HH:mm:ss", CultureInfo.InvariantCulture);
            var logGroups = groups.Select(g => new ClientLogGroup(g.GroupGuid, g.Name,
                Enum.TryParse(g.GroupNameAndType.GroupType.ToString(), out LogGroupType type) ? type : LogGroupType.UserGroup)).ToList();
            logGroups.ForEach(warehouse.GroupsDataAccess.AddOrUpdateIfExists);

            var api = warehouse.iLogDataAccess;
            foreach (var entry in api.CreateLogDTOObject(log.GetLogAsStringNonSerialised(), "", ""))
            {
                entry.Username = client.UserName;
                entry.TodaysDate = now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                if (!_duplicates.ShouldLogCapture(entry))
                    continue;
                entry.CommonLogId = api.CreateCommonLogRowId();
                api.AddNewLog(entry);
                api.CreateGroupToCommonIdLinkRecords(entry.CommonLogId, logGroups);
                // console flag, e-mail addresses, log text, time, reason, screenshot
                var alert = entry.AlertResults.Split(AlertTag);
                foreach (var address in (alert.ElementAtOrDefault(1) ?? "").Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                    _emailAlerts()?.AddEmailAlertToQueue(address, alert[4], alert[2].Replace("\u0001", "<br>"));
            }
        }
    }
}
