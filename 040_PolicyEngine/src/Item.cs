/*
 * Describes one policy item by combining fixed definition data, kept in a MasterItem, with an
 * ItemOverlay that carries the changeable enabled flag. Deserialise reads the term type first
 * because it decides how each Word element becomes an ITermString: encrypted words are decrypted
 * from hex ciphertext, and all others are read as a hex SHA-512 digest. Serialise writes each word
 * through its ToString, which yields exactly those hex forms, so a serialised item reads back with
 * equal words. The overlay has its own serialise and deserialise pair so enabled state can be
 * stored apart from the definition.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace PolicyEngine
{
    public class Item
    {
        private const Definitions.TermType TermTypeWhenNotSpecified = Definitions.TermType.Hashed;

        public Item(Guid uuid, IEnumerable<ITermString> words, string description, string author, Definitions.CaptureSeverity severity, IEnumerable<Action> actions, Definitions.TermType termType, Triggers triggers = Triggers.All)
        {
            // Triggers is a flag set, and zero means no trigger, which is rejected; the default is
            // Triggers.All.
            if (triggers == 0)
            {
                throw new ArgumentException("At least one trigger must be active on a term", nameof(triggers));
            }

            // Words and actions are copied into new lists, so later changes to the caller's
            // sequences do not reach the item.
            _masterItem = new MasterItem(uuid, words.ToList(), description, author, severity, triggers, new List<Action>(actions), termType);
            _itemOverlay = new ItemOverlay(uuid);
        }

        public Guid Uuid { get { return _masterItem.Uuid; } }
        public IEnumerable<ITermString> Words { get { return _masterItem.Words; } }
        public string Description { get { return _masterItem.Description; } }
        public string Author { get { return _masterItem.Author; } }
        public Definitions.CaptureSeverity Severity { get { return _masterItem.Severity; } }
        public Triggers Triggers { get { return _masterItem.Triggers; } }
        public IEnumerable<Action> Actions { get { return _masterItem.Actions; } }
        public Definitions.TermType TermType { get { return _masterItem.TermType; } }

        /// <summary>
        /// Enabled is stored in the overlay; Serialise and SerialiseOverlay both read it from
        /// there.
        /// </summary>
        public bool Enabled { get { return _itemOverlay.Enabled; } set { _itemOverlay.Enabled = value; } }

        #region Xml

        public XElement Serialise()
        {
            return new XElement("Item",
                new XElement("UUID", Uuid),
                new XElement("TermType", TermType),
                new XElement("Term", Words.Select(word => new XElement("Word", word))),
                new XElement("Description", Description),
                new XElement("Author", Author),
                new XElement("Severity", Severity),
                new XElement("Enabled", Enabled),
                TriggerExtensions.Serialise(Triggers),
                new XElement("Actions", Actions.Select(a => a.Serialise()))
            );
        }

        /// <summary>
        /// Any term type other than Encrypted, including Hashed, builds a HashedString from a hex
        /// digest.
        /// </summary>
        private static ITermString ITermStringFactory(string value, Definitions.TermType ty)
        {
            switch (ty)
            {
                case Definitions.TermType.Encrypted:
                    return new EncryptedString(value, true);
                default:
                    return new HashedString(value);

            }
        }

        public static Item Deserialise(XElement xmlElement)
        {
            if (xmlElement.Name != "Item")
            {
                throw new ArgumentException($"Invalid element type '{xmlElement.Name}', expected 'Item'", nameof(xmlElement));
            }

            Item item = null;

            try
            {
                var termType = GetTermType(xmlElement);

                item = new Item(
                    xmlElement.ReadElementAsGuid("UUID"),
                    xmlElement.ReadElementAsList("Term", "Word", word => ITermStringFactory(word.Value, termType)),
                    xmlElement.ReadElementAsString("Description"),
                    xmlElement.ReadElementAsString("Author"),
                    xmlElement.ReadElementAsEnum<Definitions.CaptureSeverity>("Severity"),
                    xmlElement.ReadElementAsList("Actions", "Action", Action.Deserialise),
                    termType,
                    TriggerExtensions.Deserialise(xmlElement.Element("Triggers"))
                );
                // Enabled is optional in item XML, and when it is absent the overlay default of
                // true applies. bool.Parse accepts "true" or "false" in any case and throws
                // otherwise.
                var xAttribute = xmlElement.Element("Enabled");
                if (xAttribute != null)
                    item.Enabled = bool.Parse(xAttribute.Value);

                // This check sits inside the try, so an empty Term, like any other failure here,
                // reaches the caller as an InvalidOperationException wrapping the original
                // exception.
                if (!item.Words.Any())
                {
                    throw new ArgumentException("Term must have at least one word", nameof(xmlElement));
                }
            }
            catch (Exception exception)
            {
                throw new InvalidOperationException("Caught exception while constructing PolicyEngine.Item", exception);
            }

            return item;
        }

        private static Definitions.TermType GetTermType(XElement xmlElement)
        {
            // Items without a TermType element are read as Hashed.
            var termType = TermTypeWhenNotSpecified;
            if (xmlElement.Element("TermType") != null)
            {
                termType = xmlElement.ReadElementAsEnum<Definitions.TermType>("TermType");
            }

            return termType;
        }

        public bool HasTrigger(Triggers trigger)
        {
            // True when any bit of trigger is set on this item, so a combined value asks whether
            // at least one of those triggers is active.
            return ((Triggers & trigger) != 0);
        }

        public XElement SerialiseOverlay()
        {
            return _itemOverlay.Serialise();
        }

        public void DeserialiseOverlay(XElement element)
        {
            _itemOverlay.Deserialise(element);
        }

        #endregion

        private readonly ItemOverlay _itemOverlay;
        private readonly MasterItem _masterItem;
    }
}
