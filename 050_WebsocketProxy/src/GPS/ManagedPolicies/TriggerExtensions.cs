/*
 * Writes a Triggers flag value as a Triggers element with one Trigger child per set flag, and
 * reads that form back by parsing each child's text and ORing the results together.
 */
using System.Xml.Linq;

namespace WebsocketProxy.GPS.ManagedPolicies;

public static class TriggerExtensions
{
    public static XElement Serialise(this Triggers triggers)
    {
        IEnumerable<Triggers> allTriggers = GetTriggers(triggers);
        return new XElement("Triggers",
                from t in allTriggers
                select new XElement("Trigger", t)
            );
    }

    /// <summary>
    /// Keeps every declared enum value whose bits are all set in the input; None always matches and
    /// All would collapse the set, so both are excluded, and Content|Url yields Content then Url.
    /// </summary>
    private static IEnumerable<Triggers> GetTriggers(Triggers triggers)
    {
        return
        (
            from Triggers tt in Enum.GetValues(typeof(Triggers))
            where (tt & triggers) == tt
            where tt != Triggers.All
            where tt != Triggers.None
            select tt
        );
    }

    public static Triggers Deserialise(XElement xmlElement)
    {
        if (xmlElement == null)
        {
            throw new ArgumentException("Triggers element missing", nameof(xmlElement));
        }

        if (xmlElement.Name != "Triggers")
        {
            throw new ArgumentException($"Invalid element type '{xmlElement.Name}', expected 'Triggers'", nameof(xmlElement));
        }

        // Enum.Parse matches names case-sensitively and throws ArgumentException on unknown text.
        var triggersAsStrings =
            (
                from e in xmlElement.Elements("Trigger")
                select Enum.Parse(typeof(Triggers), e.Value)
            );

        // Aggregate has no seed, so at least one Trigger child is required; with none, it throws
        // InvalidOperationException.
        return triggersAsStrings.Cast<Triggers>().Aggregate((s, t) => s | t);
    }
}
