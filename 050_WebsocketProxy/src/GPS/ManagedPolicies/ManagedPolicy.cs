/*
 * Models a managed policy: a named, versioned, time-stamped set of items with a salt, read from
 * and written to XElement trees. Deserialise checks the root name, resolves the format version,
 * and reads each required child through the XmlElementExtensions helpers before calling the
 * validating constructor. An overlay is a second XML form that holds only per-item changes keyed
 * by each item's UUID. SerialiseOverlay emits one only when some item has changes, and
 * DeserialiseOverlay applies one by mutating the matching items in place.
 */
using System.Xml.Linq;

namespace WebsocketProxy.GPS.ManagedPolicies
{
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "list")]
    public class ManagedPolicy
    {
        /// <summary>
        /// This flag is computed once in the constructor and is returned by HasHashedItems.
        /// </summary>
        private bool _hasHashedItems;

        /// <summary>
        /// A document without a FormatVersion element is treated as format 1.
        /// </summary>
        private const int FormatVersionWhenNotSpecified = 1;
        private const int CurrentFormatVersion = 1;

        /// <summary>
        /// The parameterless constructor leaves Name null, Uuid empty, Salt and Items null, and
        /// _hasHashedItems false.
        /// </summary>
        public ManagedPolicy()
        {
        }

        public string Name { get; }

        public Guid Uuid { get; }

        public int Version { get; }

        public int FormatVersion { get; }

        public DateTime Time { get; }

        /// <summary>
        /// The null! initialiser only silences nullable warnings; after the parameterless
        /// constructor, Salt still holds null.
        /// </summary>
        public byte[] Salt { get; } = null!;

        public IEnumerable<Item> Items { get; } = null!;

        public ManagedPolicy(Guid uuid, string name, int version, DateTime time, byte[] salt, IEnumerable<Item> items, int formatVersion = CurrentFormatVersion)
        {
            // The salt must be at least 8 bytes; for example, a 6-byte salt throws
            // ArgumentException, and a null salt fails when Length is read.
            if (salt.Length < 8)
            {
                throw new ArgumentException($"Invalid Salt length '{salt.Length}', expected at least 8 bytes");
            }

            Name = name;
            Uuid = uuid;
            Version = version;
            FormatVersion = formatVersion;
            Time = time;
            Salt = salt;
            // The items are copied into a new List, so a lazy sequence such as the one Deserialise
            // passes is enumerated exactly once here.
            Items = new List<Item>(items);

            _hasHashedItems = Items.Any(i => i.TermType.Equals(TermType.Hashed));
        }

        public XElement Serialise()
        {
            return new XElement("ManagedPolicy",
                new XElement("UUID", Uuid),
                new XElement("Name", Name),
                new XElement("Version", Version),
                new XElement("FormatVersion", CurrentFormatVersion),
                new XElement("Time", Time.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ")),
                new XElement("Salt", Salt.BytesToHex()),
                new XElement("Items",
                    from i in Items
                    select i.Serialise()
                    )
                );
        }

        public static ManagedPolicy Deserialise(XElement xmlElement)
        {
            if (xmlElement.Name != "ManagedPolicy")
            {
                throw new ArgumentException($"Invalid element type '{xmlElement.Name}', expected 'ManagedPolicy'", nameof(xmlElement));
            }

            // The format version is resolved first, because it is optional while every other
            // element is required and throws ArgumentException when missing.
            int formatVersion = GetFormatVersion(xmlElement);

            return new ManagedPolicy(
                xmlElement.ReadElementAsGuid("UUID"),
                xmlElement.ReadElementAsString("Name"),
                xmlElement.ReadElementAsInteger("Version"),
                xmlElement.ReadElementAsDateTime("Time"),
                xmlElement.ReadElementAsString("Salt").HexToBytes(),
                xmlElement.ReadElementAsList("Items", "Item", Item.Deserialise),
                formatVersion);
        }

        private static int GetFormatVersion(XElement xmlElement)
        {
            int version = FormatVersionWhenNotSpecified;

            if (xmlElement.Element("FormatVersion") != null)
            {
                version = xmlElement.ReadElementAsInteger("FormatVersion");
            }

            return version;
        }

        public XElement? SerialiseOverlay()
        {
            // Select is lazy, so the Any check and the XElement constructor each call
            // SerialiseOverlay on the items again.
            IEnumerable<XElement?> itemOverlays = Items.Select(i => i.SerialiseOverlay());

            if (itemOverlays.Any(x => x != null))
            {
                // XElement ignores null content, so only the items that have changes appear under
                // ItemOverlays.
                return new XElement("ManagedPolicyOverlay",
                       new XElement("MasterManagedPolicyUUID", Uuid),
                       new XElement("ItemOverlays", itemOverlays));
            }

            return null;
        }

        public void DeserialiseOverlay(XElement overlayPolicyElement)
        {
            // ToDictionary throws if two items share a UUID, and its keys use the default Guid
            // text, which is lowercase with hyphens.
            Dictionary<string, Item> itemDictionary = Items.ToDictionary(i => i.Uuid.ToString());
            // The null-forgiving operator means a missing ItemOverlays element causes a
            // NullReferenceException on the next line.
            XElement itemOverlaysElement = overlayPolicyElement.Element("ItemOverlays")!;
            IEnumerable<XElement> itemOverlays = itemOverlaysElement.Elements("ItemOverlay");

            foreach (XElement itemOverlayElement in itemOverlays)
            {
                XElement? itemMasterUuid = itemOverlayElement.Element("MasterUUID");

                // An overlay that has no MasterUUID, or whose MasterUUID text matches no item key
                // exactly, is skipped silently.
                if (itemMasterUuid != null && itemDictionary.ContainsKey(itemMasterUuid.Value))
                {
                    // Mutate the item in the managed policy via overlayed changes
                    itemDictionary[itemMasterUuid.Value].DeserialiseOverlay(itemOverlayElement);
                }
            }
        }

        public bool HasHashedItems()
        {
            return _hasHashedItems;
        }
    }
}
