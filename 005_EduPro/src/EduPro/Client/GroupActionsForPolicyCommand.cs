/*
 * Collects the email actions that apply to one capture and runs them against its log. The
 * constructor builds these actions once: the email actions of the policy matched by GUID or name,
 * followed by the group's actions for all policies. Execute runs them in that order, and each
 * action applies its own severity check.
 */
using ApplicationDataDLL;
using Definitions;
using PolicyEngine;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace EduPro.Client
{
    /// <summary>
    /// Identifies the captured policy by GUID and name and carries the capture's severity.
    /// </summary>
    public class CaptureContext
    {
        public string PolicyName { get; set; }
        public System.Guid? PolicyGuid { get; set; }
        public SeverityLevel Severity { get; set; }
    }

    public class GroupActionsForPolicyCommand
    {
        private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly GroupActions _groupActions;
        private readonly clsLog _captureLog;
        private readonly List<IActionCommand> _actions;
        private readonly CaptureContext _captureContext;

        public GroupActionsForPolicyCommand(GroupActions groupActions, clsLog captureLog, CaptureContext captureContext)
        {
            _captureContext = captureContext;
            _groupActions = groupActions;
            _captureLog = captureLog;
            _actions = new List<IActionCommand>();
            // The actions are built at construction, so Execute does not see later changes to the
            // group's policies.
            _actions.AddRange(BuildEmailActions());
        }

        public void Execute()
        {
            Log.InfoFormat("Execute '{0}' actions for Group '{1}' & {2} Policies", _captureContext.Severity, _groupActions.Name, _groupActions.ActionablePolicies.Count());
            _actions.ForEach(action => action.Execute());
        }
                
        private IEnumerable<IActionCommand> BuildEmailActions()
        {
            var policyEmailActions = new List<EmailActionCommand>();
            if (_groupActions.ActionablePolicies.Any())
            {
                var actionablePolicy = _groupActions.FindActionablePolicy(_captureContext.PolicyGuid, _captureContext.PolicyName);
                if (actionablePolicy != null)
                {
                    // Only actions whose Type is exactly "email" are kept; other types are ignored
                    // here.
                    policyEmailActions = actionablePolicy.Actions
                        .Where(x => x.Type == "email")
                        .Select(x => new EmailActionCommand(x, _captureLog, _captureContext.Severity)).ToList();
                }
            }

            var groupEmailActions = new List<EmailActionCommand>();
            if (_groupActions.ActionsForAllPolicies.Any())
            {
                groupEmailActions = _groupActions.ActionsForAllPolicies
                    .Where(x => x.Type == "email")
                    .Select(x => new EmailActionCommand(x, _captureLog, _captureContext.Severity)).ToList();
            }
            // Policy-specific actions come first, so their parameters precede the group-wide ones
            // in the alert list.
            return policyEmailActions.Concat(groupEmailActions);
        }
    }
}
