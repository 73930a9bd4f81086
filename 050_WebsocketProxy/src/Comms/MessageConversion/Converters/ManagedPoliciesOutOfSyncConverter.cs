using System.Text.Json;
using System.Xml.Linq;
using WebsocketProxy.DTO;
using WebsocketProxy.GPS.ManagedPolicies;
using GpsManagedPolicy = WebsocketProxy.GPS.ManagedPolicies.ManagedPolicy;
using ManagedPolicy = WebsocketProxy.DTO.ManagedPolicy;

namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>
/// MANAGEDPOLICIESOUTOFSYNC: the client's managed policies are out of date; the body carries them as the
/// ManagedPolicies XML, which the client gets as the DTO's ManagedPolicy list.
/// </summary>
public class ManagedPoliciesOutOfSyncConverter() : DelimitedMessageConverter(false)
{
    protected override string ToPayload(string sender, string body)
    {
        return JsonSerializer.Serialize(ManagedPolicies.FromXmlString(body).Select(ToDto).ToArray());
    }

    protected override string ToBody(string? payload)
    {
        ManagedPolicy[] policies = JsonSerializer.Deserialize<ManagedPolicy[]>(payload!)!;
        return new ManagedPolicies(policies.Select(FromDto)).Serialise().ToString();
    }

    private static ManagedPolicy ToDto(GpsManagedPolicy policy)
    {
        return new ManagedPolicy
        {
            UUID = policy.Uuid.ToString(),
            Name = policy.Name,
            Version = (ushort)policy.Version,
            FormatVersion = (byte)policy.FormatVersion,
            Time = policy.Time,
            Salt = policy.Salt.BytesToHex(),
            Items = policy.Items.Select(item => new ManagedPolicyItem
            {
                UUID = item.Uuid.ToString(),
                TermType = item.TermType.ToString(),
                Term = item.Words.Select(word => word.ToString()).ToArray(),
                Description = item.Description,
                Author = item.Author,
                Severity = item.Severity.ToString(),
                Enabled = item.Enabled,
                Triggers = item.Triggers.Serialise().Elements().Select(trigger => trigger.Value).ToArray(),
                Actions = item.Actions.Select(action => action.Type.ToString()).ToArray()
            }).ToArray()
        };
    }

    private static GpsManagedPolicy FromDto(ManagedPolicy policy)
    {
        return new GpsManagedPolicy(
            Guid.Parse(policy.UUID),
            policy.Name,
            policy.Version,
            policy.Time,
            policy.Salt.HexToBytes(),
            policy.Items.Select(FromDto),
            policy.FormatVersion);
    }

    private static Item FromDto(ManagedPolicyItem item)
    {
        TermType termType = Enum.Parse<TermType>(item.TermType);
        return new Item(
            Guid.Parse(item.UUID),
            item.Term.Select(word => termType == TermType.Encrypted ? (ITermString)new EncryptedString(word, true) : new HashedString(word)),
            item.Description,
            item.Author,
            Enum.Parse<CaptureSeverity>(item.Severity),
            item.Actions.Select(action => new GPS.ManagedPolicies.Action(Enum.Parse<ActionType>(action))),
            termType,
            TriggerExtensions.Deserialise(new XElement("Triggers", item.Triggers.Select(trigger => new XElement("Trigger", trigger)))))
        {
            Enabled = item.Enabled
        };
    }
}
