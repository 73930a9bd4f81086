/*
 * Plain data holders for a named group of policy actions: actions that apply to every policy, plus
 * action lists for individual policies identified by name and an optional GUID.
 */
using System;
using System.Collections.Generic;

namespace PolicyEngine
{
    public class GroupActions
    {
        public string Name { get; set; }
        public IEnumerable<PolicyAction> ActionsForAllPolicies { get; set; }
        public IEnumerable<ActionablePolicy> ActionablePolicies { get; set; }

        public GroupActions(string name)
        {

            // The collections start empty rather than null, so callers can enumerate them without
            // checks unless a setter replaces them.
            ActionsForAllPolicies = new List<PolicyAction>();
            ActionablePolicies = new List<ActionablePolicy>();
            Name = name;
        }
    }

    public class ActionablePolicy
    {
        public string PolicyName { get; set; }
        public Guid? PolicyGUID { get; set; }

        public IEnumerable<PolicyAction> Actions { get; set; }

        public ActionablePolicy(string name, Guid? guid)
        {
            Actions = new List<PolicyAction>();
            PolicyName = name;
            PolicyGUID = guid;
        }
    }

    public class PolicyAction
    {
        public string Type { get; set; }
        public string SeverityLevel { get; set; }
        public string ActionParameters { get; set; }

        /// <summary>
        /// ActionParameters is not set here and stays null until assigned.
        /// </summary>
        public PolicyAction(string type, string level)
        {
            Type = type;
            SeverityLevel = level;
        }
    }

}
