/*
 * Defines a read-only record of a policy item with its words, description, author, severity,
 * triggers, actions and term type. Alongside it is a command contract for updating one item of a
 * managed policy, which reports whether that item changed.
 */
using System;
using System.Collections.Generic;
using Definitions;

namespace PolicyEngine
{
    public interface IManagedPolicyItemCommand
    {
        /// <summary>
        /// Updates an item in a policy
        /// </summary>
        ItemUpdateState UpdateItem(ManagedPolicies managedPolicies, Guid policyId, Guid itemId);
    }

    /// <summary>
    /// Result returned by IManagedPolicyItemCommand.UpdateItem.
    /// </summary>
    public enum ItemUpdateState
    {
        ItemChanged,
        ItemNotChanged
    }

    public class MasterItem
    {
        public MasterItem(
            Guid uuid,
            IEnumerable<ITermString> words,
            string description,
            string author,
            CaptureSeverity severity,
            Triggers triggers,
            IEnumerable<Action> actions,
            TermType termType)
        {
            Uuid = uuid;
            // The sequence is stored as passed, so a lazy sequence is enumerated afresh each time
            // Words is read.
            Words = words;
            Description = description;
            Author = author;
            Severity = severity;
            Triggers = triggers;
            Actions = actions;
            TermType = termType;
        }

        public Guid Uuid { get; private set; }
        public IEnumerable<ITermString> Words { get; private set; }
        public string Description { get; private set; }
        public string Author { get; private set; }
        public CaptureSeverity Severity { get; private set; }

        public Triggers Triggers { get; private set; }

        public IEnumerable<Action> Actions { get; private set; }

        public TermType TermType { get; private set; }
    }
}
