/*
 * Decides whether a client may be remotely viewed and controlled. It works out the applied value
 * of the remote view-and-control setting across the names of the client's groups. The two public
 * methods differ only in whether group priority is ignored when that value is calculated.
 */
using ApplicationDataDLL;
using System.Linq;
using Server.Controllers;
using IClient = Server.IClient;

namespace Server.Services
{
    public class GroupPolicyService : IGroupPolicyService
    {
        private readonly IAppliedGroupPolicyCalculator _appliedGroupPolicyCalculator;
        private readonly IClientsInGroupsProvider _clientsInGroupsIndexer;

        public GroupPolicyService(IAppliedGroupPolicyCalculator appliedGroupPolicyCalculator, IClientsInGroupsProvider clientsInGroupsIndexer)
        {
            _appliedGroupPolicyCalculator = appliedGroupPolicyCalculator;
            _clientsInGroupsIndexer = clientsInGroupsIndexer;
        }

        public bool CanViewIgnoringGroupPriority(IClient client)
        {
            return IsRemoteViewingAndControlAllowed(client, true);
        }

        public bool CanViewConsideringGroupPriority(IClient client)
        {
            return IsRemoteViewingAndControlAllowed(client, false);
        }

        private bool IsRemoteViewingAndControlAllowed(IClient client, bool ignoreGroupPriority)
        {
            // Groups are passed to the calculator by name, not by GUID.
            var groups = _clientsInGroupsIndexer.ClientGroups(client).Select(g => g.Name).ToList();
            var policyValue = _appliedGroupPolicyCalculator.CalculateAppliedPolicy(GroupSettingType.RemoteViewAndControlAllowed, groups, ignoreGroupPriority);
            // The calculator returns the setting as display text. Only these two exact,
            // case-sensitive strings allow access, so any other text, including null, denies.
            return
                policyValue == "Yes (Allow)" ||
                policyValue == "Yes (Auto Allow after timeout)";
        }
    }
}
