using System.Security.Cryptography;

namespace WebsocketProxy.GPS.ManagedPolicies
{
    /// <summary>
    /// Used to store one item before it is put in a managed policy
    /// </summary>
    public class MasterItem
    {
        /// <summary>
        /// Takes the properties of the immutable object and uses them to populate an Item object to be put into a managed policy
        /// </summary>
        public MasterItem(Guid uuid, IEnumerable<ITermString> words, string? description, string? author, CaptureSeverity severity, Triggers triggers,
            IEnumerable<Action> actions, TermType termType)
        {
            Uuid = uuid;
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
        public string? Description { get; private set; }
        public string? Author { get; private set; }
        public CaptureSeverity Severity { get; private set; }
        public Triggers Triggers { get; private set; }
        public IEnumerable<Action> Actions { get; private set; }
        public TermType TermType { get; private set; }
    }
}
