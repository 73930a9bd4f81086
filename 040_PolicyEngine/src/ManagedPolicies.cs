/*
 * Holds the full set of managed policies and converts it to and from XML, both as complete
 * definitions and as overlays carrying only per-item enabled changes. The XML strings are cached
 * in two temporary files created on first use, and each cache has a validity flag. The enable and
 * disable methods clear both flags, so the next ToXmlString or OverlaysToXmlString call rewrites
 * its file before reading it back. Setting Enabled on an Item directly does not clear the flags.
 * Both locks are static, so cache writes are serialised across all instances, and the finaliser
 * deletes both files.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml.Linq;
using log4net;

namespace PolicyEngine
{
    public class ManagedPolicies: IEnumerable<ManagedPolicy>
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private static readonly object PolicyCacheLock = new object();
        private static readonly object OverlayCacheLock = new object();

        public IEnumerable<ManagedPolicy> Policies { get; private set; }

        public ManagedPolicies(IEnumerable<ManagedPolicy> managedPolicies)
        {
            // Materialising the list forces the lazy per-policy deserialisation, so malformed XML
            // fails in the constructor rather than on later enumeration.
            Policies = managedPolicies.ToList();
            _cachedPoliciesXMLValid = false;
            _cachedOverlaysXMLValid = false;
        }

        #region Xml

        public XDocument Serialise()
        {
            return new XDocument(
                new XDeclaration("1.0", "utf-8", null),
                    new XElement("ManagedPolicies",
                        Policies.Select(p => p.Serialise())
                    )
            );
        }

        public static ManagedPolicies Deserialise(XDocument document)
        {
            // A null document or a missing root gives a null name, which fails this check and
            // raises ArgumentException.
            var rootName = document?.Root?.Name;
            if (rootName != "ManagedPolicies")
            {
                throw new ArgumentException($"Invalid element type '{rootName}', expected 'ManagedPolicies'", nameof(document));
            }
            Log.InfoFormat("Creating Managed Policies Object");
            return new ManagedPolicies(
                document.Root.Elements("ManagedPolicy")
                    .Select(ManagedPolicy.Deserialise)
            );
        }
        #endregion

        #region IEnumerable

        public IEnumerator<ManagedPolicy> GetEnumerator()
        {
            return Policies.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return Policies.GetEnumerator();
        }

        #endregion

        private bool _cachedPoliciesXMLValid;
        private string _policyCacheFilename = "";


        public string ToXmlString(Encoding encoding, bool indent = false, string indentChars = "")
        {
            lock (PolicyCacheLock)
            {
                // Once the cache is valid, later calls return the stored file text whatever
                // encoding or indent arguments they pass.
                if (!_cachedPoliciesXMLValid)
                {
                    CreateTempFiles();
                    File.WriteAllText(_policyCacheFilename, XmlUtilities.ToXmlString(encoding, Serialise(), indent, indentChars));
                    _cachedPoliciesXMLValid = true;
                }

                return File.ReadAllText(_policyCacheFilename);
            }
        }
        /// <summary>
        /// Goes through Deserialise, so the same root check and exceptions apply.
        /// </summary>
        public static ManagedPolicies FromXmlString(string xml)
        {
            return Deserialise(XDocument.Parse(xml));
        }

        #region Overlays

        private bool _cachedOverlaysXMLValid;

        private string _overlayCacheFilename = "";


        private XDocument SerialiseOverlays()
        {
            return new XDocument(
                new XDeclaration("1.0", "utf-8", null),
                new XElement("ManagedPoliciesOverlays",
                    Policies.Select(p => p.SerialiseOverlay())
                )
            );
        }

        public string OverlaysToXmlString(Encoding encoding, bool indent = false, string indentChars = "")
        {
            lock (OverlayCacheLock)
            {
                if (!_cachedOverlaysXMLValid)
                {
                    CreateTempFiles();
                    File.WriteAllText(_overlayCacheFilename, XmlUtilities.ToXmlString(encoding, SerialiseOverlays(), indent, indentChars));
                    _cachedOverlaysXMLValid = true;
                }
                return File.ReadAllText(_overlayCacheFilename);
            }
        }

        public void DeserialiseOverlays(string xml)
        {
            _cachedOverlaysXMLValid = false;
            var document = XDocument.Parse(xml);
            foreach (var policy in Policies)
            {
                // Matches on the default string form of the policy GUID, which is the form
                // SerialiseOverlay writes. Only the first matching overlay is applied, and
                // policies without one keep their current state.
                var overlay = document?.Root?.Elements("ManagedPolicyOverlay").FirstOrDefault(
                                  o => o.Element("MasterManagedPolicyUUID")?.Value == policy.Uuid.ToString());
                if (overlay != null)
                {
                    policy.DeserialiseOverlay(overlay);
                }
            }
        }

        public void EnableItem(String policyId, String itemId)
        {
            // Both flags are cleared before the lookup, so even ids that match nothing make the
            // next XML call rewrite its file.
            _cachedPoliciesXMLValid = false;
            _cachedOverlaysXMLValid = false;
            Item item = FindItem(policyId, itemId);
            if (item != null)
            {
                item.Enabled = true;
            }
        }

        public void DisableItem(String policyId, String itemId)
        {
            _cachedPoliciesXMLValid = false;
            _cachedOverlaysXMLValid = false;
            Item item = FindItem(policyId, itemId);
            if (item != null)
            {
                item.Enabled = false;
            }
        }

        public void EnableItem(Item item)
        {
            _cachedPoliciesXMLValid = false;
            _cachedOverlaysXMLValid = false;
            if (item != null)
            {
                item.Enabled = true;
            }
        }

        public void DisableItem(Item item)
        {
            _cachedPoliciesXMLValid = false;
            _cachedOverlaysXMLValid = false;
            if (item != null)
            {
                item.Enabled = false;
            }
        }

        private Item FindItem(String policyIdString, String itemIdString)
        {
            Guid policyGuid = new Guid();
            Guid itemGuid = new Guid();
            // If either id fails to parse, or no policy or item matches, the result is null and
            // the callers change nothing.
            if (!Guid.TryParse(itemIdString, out itemGuid) || !Guid.TryParse(policyIdString, out policyGuid)) {
                return null;
            }
            ManagedPolicy policy = Policies.FirstOrDefault(position => position.Uuid == policyGuid);
            if (policy != null)
            {
                return policy.Items.FirstOrDefault(itemMatch => itemMatch.Uuid == itemGuid);
            }
            return null;
        }

        private void CreateTempFiles()
        {
            // Only the policy file name is checked because both names are assigned together.
            if (String.IsNullOrEmpty(_policyCacheFilename))
            {
                _policyCacheFilename = TempFileProvider.Instance.GetTempFile();
                _overlayCacheFilename = TempFileProvider.Instance.GetTempFile();
                Log.Info("Created Temp file: " + _policyCacheFilename);
                Log.Info("Created Temp file: " + _overlayCacheFilename);
            }
        }

        ~ManagedPolicies()
        {
            TempFileProvider.Instance.DeleteTempFile(_policyCacheFilename);
            TempFileProvider.Instance.DeleteTempFile(_overlayCacheFilename);
        }

        #endregion
    }
}
