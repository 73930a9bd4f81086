/*
 * Describes one versioned managed policy: its identity, timestamp, salt and items, with conversion
 * to and from XML. Full serialisation nests each Item's XML. SerialiseOverlay and
 * DeserialiseOverlay carry only the enabled changes of its items, matched by item UUID. Whether
 * any item uses hashed terms is worked out once in the constructor and only read afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace PolicyEngine
{
    public class ManagedPolicy
    {
        private bool _hasHashedItems;
        private const int FormatVersionWhenNotSpecified = 1;
        private const int CurrentFormatVersion = 1;

        public string Name { get; private set; }
        public Guid Uuid { get; private set; }
        public int Version { get; private set; }
        public int FormatVersion { get; private set; }
        public DateTime Time { get; private set; }
        public byte[] Salt { get; private set; }
        public IEnumerable<Item> Items { get; private set; }

        public ManagedPolicy(Guid uuid, string name, int version, DateTime time, byte[] salt, IEnumerable<Item> items, int formatVersion = FormatVersionWhenNotSpecified)
        {
            // Salts shorter than 8 bytes are rejected; longer salts are accepted.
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
            // Items are copied into a new list and the setter is private, so the hashed-item flag
            // computed next stays in step with the items.
            Items = new List<Item>(items);
            _hasHashedItems = Items.Any(i => i.TermType.Equals(Definitions.TermType.Hashed));
        }

        #region Xml

        public XElement Serialise()
        {
            return new XElement("ManagedPolicy",
                new XElement("UUID", Uuid),
                new XElement("Name", Name),
                new XElement("Version", Version),
                new XElement("FormatVersion", CurrentFormatVersion),
                new XElement("Time", Time.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ")),
                new XElement("Salt", Salt.BytesToHex()),
                new XElement("Items", Items.Select(i => i.Serialise()))
            );
        }

        public static ManagedPolicy Deserialise(XElement xmlElement)
        {
            if (xmlElement.Name != "ManagedPolicy")
            {
                throw new ArgumentException($"Invalid element type '{xmlElement.Name}', expected 'ManagedPolicy'", nameof(xmlElement));
            }
            var formatVersion = GetFormatVersion(xmlElement);

            return new ManagedPolicy(
                xmlElement.ReadElementAsGuid("UUID"),
                xmlElement.ReadElementAsString("Name"),
                xmlElement.ReadElementAsInteger("Version"),
                xmlElement.ReadElementAsDateTime("Time"),
                xmlElement.ReadElementAsString("Salt").HexToBytes(),
                xmlElement.ReadElementAsList("Items", "Item", Item.Deserialise),
                formatVersion
            );
        }

        private static int GetFormatVersion(XElement xmlElement)
        {
            // Policies without a FormatVersion element are treated as version 1.
            var formatVersion = FormatVersionWhenNotSpecified;
            if (xmlElement.Element("FormatVersion") != null)
            {
                formatVersion = xmlElement.ReadElementAsInteger("FormatVersion");
            }

            return formatVersion;
        }

        public XElement SerialiseOverlay()
        {
            // Items without changes return null, and those nulls are skipped inside ItemOverlays.
            // If every item returns null, the whole policy overlay is null and is left out of the
            // document.
            var overlays = Items.Select(i => i.SerialiseOverlay());

            if (overlays.Any(x => x != null))
            {
                return new XElement("ManagedPolicyOverlay",
                    new XElement("MasterManagedPolicyUUID", Uuid),
                    new XElement("ItemOverlays", overlays)
                );
            }

            return null;
        }

        public void DeserialiseOverlay(XElement overlayPolicyElement)
        {
            // Keys use the default string form of each GUID, which matches MasterUUID as item
            // overlays write it. Two items with the same UUID make ToDictionary throw, and
            // overlays for unknown items are ignored.
            var items = Items.ToDictionary(i => i.Uuid.ToString());
            foreach (var overlaiedItem in overlayPolicyElement.Element("ItemOverlays").Elements("ItemOverlay"))
            {
                var masterUuid = overlaiedItem.Element("MasterUUID");
                if (masterUuid != null && items.ContainsKey(masterUuid.Value))
                {
                    items[masterUuid.Value].DeserialiseOverlay(overlaiedItem);
                }
            }
        }

        public bool HasHashedItems()
        {
            return _hasHashedItems;
        }

        #endregion
    }
}
