/*
 * Holds the enabled flag for one item with the id of that item. It writes an XML element only when
 * the flag differs from the default of true.
 */
using System;
using System.Xml.Linq;

namespace PolicyEngine
{
    public class ItemOverlay
    {
        public ItemOverlay(Guid masterId)
        {
            _masterId = masterId;
        }

        public bool Enabled
        {
            get { return _enabled; }
            set { _enabled = value; }
        }

        #region Xml

        public XElement Serialise()
        {
            // Only disabled items produce an ItemOverlay element; enabled ones return null, which
            // LINQ to XML skips in the parent.
            if (!HasChanges)
            {
                return null;
            }

            return new XElement("ItemOverlay",
                new XElement("MasterUUID", _masterId),
                new XElement("Enabled", Enabled));
        }

        private bool HasChanges => _enabled != EnabledDefault;

        public void Deserialise(XElement element)
        {
            // MasterUUID is not checked here; ManagedPolicy matches it before calling.
            var xAttribute = element.Element("Enabled");
            if (xAttribute != null)
                Enabled = bool.Parse(xAttribute.Value);
        }

        #endregion

        private const bool EnabledDefault = true;

        private readonly Guid _masterId;
        private bool _enabled = EnabledDefault;
    }
}
