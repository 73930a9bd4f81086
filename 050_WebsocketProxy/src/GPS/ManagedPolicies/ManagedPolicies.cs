/*
 * Holds managed policy items and converts them to and from XML. An Item keeps its fixed data in a
 * master part and only its Enabled flag in an overlay, so a local enable or disable can be saved
 * apart from the policy itself. Each word is an EncryptedString (AES over UTF-8, kept as hex) or a
 * HashedString (SHA-512 over the word plus an 8-byte salt, kept as hex), written through ToString
 * and rebuilt by Item.Deserialise according to TermType. Given a TempFileProvider, ManagedPolicies
 * caches the policy XML and the overlay XML in temp files until an enable, disable or overlay load
 * clears the cache flags.
 */
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;

namespace WebsocketProxy.GPS.ManagedPolicies;

/// <summary>
/// Encapsulates an action to be taken on a policy item match
/// NOTE: Immutable once created for thread-safety
/// </summary>
public class Action(ActionType type)
{
    public ActionType Type { get; private set; } = type;

    public XElement Serialise()
    {
        // The element text is the enum member's name, which Deserialise parses back with
        // ReadValueAsEnum.
        return new XElement("Action", Type.ToString());
    }

    public static Action Deserialise(XElement xmlElement)
    {
        // Only an element named exactly Action is accepted, so passing the Actions wrapper throws
        // ArgumentException.
        if (xmlElement.Name != "Action")
            throw new ArgumentException($"Invalid element type '{xmlElement.Name}', expected 'Action'", nameof(xmlElement));
        return new Action(xmlElement.ReadValueAsEnum<ActionType>());
    }
}

public class EncryptedString : ITermString
{
    /// <summary>
    /// With alreadyEncrypted true, text must be hex ciphertext and is decrypted at once; otherwise
    /// it is the plain word and is encrypted at once, so both forms are held from construction on.
    /// Bad hex, or bytes that don't decrypt, throw here in the constructor.
    /// </summary>
    public EncryptedString(string text, bool alreadyEncrypted)
    {
        if (alreadyEncrypted)
        {
            _encryptedTerm = text;
            _plainTextTerm = DecryptString(_encryptedTerm);
        }
        else
        {
            _plainTextTerm = text;
            _encryptedTerm = EncryptString(_plainTextTerm);
        }
    }

    private string DecryptString(string text)
    {
        using var aes = CreateAes();
        // Hex pairs become bytes, e.g. "0aff" gives {10, 255}; the result must be whole 16-byte
        // AES blocks ending in PKCS7 padding, or TransformFinalBlock throws.
        var encryptedText = text.HexToBytes();
        var bytes = aes.CreateDecryptor().TransformFinalBlock(encryptedText, 0, encryptedText.Length);
        return Encoding.UTF8.GetString(bytes);
    }

    private static byte[] GetHash(string term)
    {
        using var shaHash = SHA512.Create();
        return shaHash.ComputeHash(Encoding.UTF8.GetBytes(term));
    }

    private static Aes CreateAes()
    {
        // The 64-byte SHA-512 digest of Key supplies both values: bytes 0–31 form the 256-bit key
        // and bytes 32–47 the 16-byte IV, with bytes 48–63 unused. Because key and IV never
        // change, a given word always encrypts to the same hex, which lets Equals and GetHashCode
        // compare ciphertexts.
        var key = GetHash(Key);
        var aes = Aes.Create();
        aes.IV = key.Skip(32).Take(16).ToArray();
        aes.Key = key.Take(32).ToArray();
        aes.Mode = CipherMode.CBC;
        aes.Padding = PaddingMode.PKCS7;
        return aes;
    }

    private string EncryptString(string unencryptedText)
    {
        using var aes = CreateAes();
        var unencryptedBytes = Encoding.UTF8.GetBytes(unencryptedText);
        // Output is lowercase hex, two characters per byte; a 5-byte word pads to one 16-byte
        // block and becomes 32 hex characters.
        return aes.CreateEncryptor().TransformFinalBlock(unencryptedBytes, 0, unencryptedBytes.Length).BytesToHex();
    }

    public override string ToString()
    {
        // Returns the ciphertext, so Item.Serialise writes encrypted words as hex and never as
        // plain text.
        return _encryptedTerm;
    }

    public override int GetHashCode()
    {
        // Hashes the ciphertext string, consistent with Equals comparing ciphertexts.
        return _encryptedTerm?.GetHashCode() ?? 0;
    }
    
    public override bool Equals(object? obj)
    {
        return obj is EncryptedString termString && Equals(termString);
    }

    private readonly string _plainTextTerm;
    private readonly string _encryptedTerm;
    
    // WARNING: These fixed values have been chosen so that results can be compared
    // with the server-side Enforcer - they should NOT be modified so as to ensure
    // ongoing compatibility - if they are changed, older policies published prior
    // to the change will stop working correctly.
    private const string Key = "<TERM_ENCRYPTION_KEY>";

    /// <summary>
    /// Equal only when the hex strings match exactly; EncryptString emits lowercase, so an instance
    /// built from uppercase hex differs from the same bytes in lowercase.
    /// </summary>
    public bool Equals(EncryptedString? other)
    {
        return _encryptedTerm == other!._encryptedTerm;
    }

    public string PlainText()
    {
        return _plainTextTerm;
    }
}

public class HashedString : ITermString
{
    /// <summary>
    /// Builds the hash from a plain word and salt; the other constructor takes an existing hash as
    /// hex, so an Item read from XML holds only hashes.
    /// </summary>
    public HashedString(string str, byte[] salt)
    {
        _sha512Hash = Hash(str, salt);
    }

    public HashedString(string hashedWordHex)
    {
        // A hash written by ToString is 128 hex characters, giving the 64 digest bytes.
        _sha512Hash = hashedWordHex.HexToBytes();
    }

    private static byte[] Hash(string value, byte[] salt)
    {
        // Salt must be exactly 8 bytes; any other length throws before hashing.
        if (salt.Length != _saltLength)
            throw new ArgumentException($"Invalid salt length '{salt.Length}', expected 8 bytes", nameof(salt));
        
        var utf8EncodedValue = Encoding.UTF8.GetBytes(value);
        using var memoryStream = new MemoryStream();
        using var shaHash = SHA512.Create();

        // The digest covers the word's UTF-8 bytes followed by the salt, e.g. "ab" with salt s
        // hashes the 10 bytes 61 62 s0…s7; the stream is rewound so ComputeHash reads from its
        // start.
        memoryStream.Write(utf8EncodedValue, 0, utf8EncodedValue.Length);
        memoryStream.Write(salt, 0, salt.Length);
        memoryStream.Seek(0, SeekOrigin.Begin);
        return shaHash.ComputeHash(memoryStream);
    }

    public override int GetHashCode()
    {
        // Computed once and cached: starting at 17, each byte multiplies by 31 and adds, wrapping
        // on overflow in the default unchecked context, e.g. {1, 2} gives 17*31+1 = 528, then
        // 528*31+2 = 16370.
        _hashCode ??= _sha512Hash.Aggregate(17, (current, element) => current * 31 + element);
        return _hashCode.Value;
    }
    
    public override bool Equals(object? obj)
    {
        return obj is HashedString termString && Equals(termString);
    }

    private readonly byte[] _sha512Hash;
    private int? _hashCode;

    // WARNING: The salt length is hardcoded so that results can be compared with the
    // server-side Enforcer.
    private const int _saltLength = 8;

    public bool Equals(HashedString? other)
    {
        // Compares all digest bytes in order, matching GetHashCode, which is built from the same
        // bytes.
        return _sha512Hash.SequenceEqual(other!._sha512Hash);
    }

    public override string ToString()
    {
        // Lowercase hex, 128 characters for a 64-byte digest, which the hex constructor reads
        // back.
        return _sha512Hash.BytesToHex();
    }
}

public static class HexExtensions
{
    public static byte[] HexToBytes(this string hexString)
    {
        try
        {
            // Parses two characters at each even index as base 16, so "0AfF" gives {10, 255} and
            // "" gives an empty array. With an odd length the last Substring runs past the end;
            // that failure or any non-hex character is rethrown as ArgumentException wrapping the
            // original.
            return Enumerable.Range(0, hexString.Length)
                .Where(x => x % 2 == 0)
                .Select(x => Convert.ToByte(hexString.Substring(x, 2), 16))
                .ToArray();
        }
        catch (Exception e)
        {
            throw new ArgumentException($"Invalid hex string '{hexString}'", nameof(hexString), e);
        }
    }

    public static string BytesToHex(this ICollection<byte> bytes)
    {
        // Sizes the builder at two characters per byte and appends each byte as lowercase
        // two-digit hex, so {10, 255} becomes "0aff".
        return bytes.Aggregate(new StringBuilder(bytes.Count * 2), (sb, b) => sb.Append(b.ToString("x2"))).ToString();
    }

    public static string BytesToHex(this IEnumerable<byte> bytes)
    {
        // Gives the same text for sequences with no count; arrays and lists bind to the more
        // specific ICollection overload.
        return bytes.Aggregate(new StringBuilder(), (sb, b) => sb.Append(b.ToString("x2"))).ToString();
    }
}

public class Item
{
    /// <summary>
    /// Rejects Triggers.None, then copies words and actions into new lists so later changes to the
    /// caller's sequences don't reach the item. Each item starts enabled because its overlay
    /// defaults to enabled.
    /// </summary>
    public Item(Guid uuid, IEnumerable<ITermString> words, string description, string author, CaptureSeverity severity, IEnumerable<Action> actions, TermType termType, Triggers triggers=Triggers.All)
    {
        if (triggers == Triggers.None)
            throw new ArgumentException("At least one trigger must be active on a term", nameof(triggers));
        _masterItem = new MasterItem(uuid, words.ToList(), description, author, severity, triggers, new List<Action>(actions), termType);
        _itemOverlay = new ItemOverlay(uuid);
    }

    public Guid Uuid => _masterItem.Uuid;

    public IEnumerable<ITermString> Words => _masterItem.Words;

    public string Description => _masterItem.Description;
    
    public string Author => _masterItem.Author;

    public CaptureSeverity Severity => _masterItem.Severity;

    public Triggers Triggers => _masterItem.Triggers;

    public IEnumerable<Action> Actions => _masterItem.Actions;

    public TermType TermType => _masterItem.TermType;

    /// <summary>
    /// Enabled lives only in the overlay, so toggling it leaves the master data unchanged and shows
    /// up in SerialiseOverlay.
    /// </summary>
    public bool Enabled
    {
        get => _itemOverlay.Enabled;
        set => _itemOverlay.Enabled = value;
    }

    public XElement Serialise()
    {
        // Each word is added as element content and written through its ToString: ciphertext hex
        // for EncryptedString, hash hex for HashedString, which Deserialise reads back under the
        // same TermType.
        return new XElement("Item",
            new XElement("UUID", Uuid),
            new XElement("TermType", this.TermType),
            new XElement("Term", Words.Select(word => new XElement("Word", word))),
            new XElement("Description", Description),
            new XElement("Author", Author),
            new XElement("Severity", Severity),
            new XElement("Enabled", Enabled),
            this.Triggers.Serialise(),
            new XElement("Actions", Actions.Select(a => a.Serialise())));
    }

    private const TermType TermTypeWhenNotSpecified = TermType.Hashed;

    private static ITermString ITermStringFactory(string value, TermType ty)
    {
        // Any type other than Encrypted, including the default Hashed, treats the text as a hash
        // in hex.
        return ty == TermType.Encrypted ? new EncryptedString(value, alreadyEncrypted: true) : new HashedString(value);
    }

    public static Item Deserialise(XElement xmlElement)
    {
        if (xmlElement.Name != "Item")
            throw new ArgumentException($"Invalid element type '{xmlElement.Name}', expected 'Item'", nameof(xmlElement));

        Item? item = null;
        try
        {
            // TermType is read first because every Word is built with it; a missing TermType
            // element means Hashed.
            var termType = GetTermType(xmlElement);
            item = new Item(xmlElement.ReadElementAsGuid("UUID"),
                xmlElement.ReadElementAsList("Term", "Word", word => ITermStringFactory(word.Value, termType)),
                xmlElement.ReadElementAsString("Description"),
                xmlElement.ReadElementAsString("Author"),
                xmlElement.ReadElementAsEnum<CaptureSeverity>("Severity"),
                xmlElement.ReadElementAsList("Actions", "Action", Action.Deserialise),
                termType,
                TriggerExtensions.Deserialise(xmlElement.Element("Triggers")));
            
            // Enabled is optional and leaves the item enabled when absent; a value bool.Parse
            // rejects throws.
            var enabledElement = xmlElement.Element("Enabled");
            if (enabledElement != null)
                item.Enabled = bool.Parse(enabledElement.Value);

            // An empty Term is detected only after construction; like every failure in this block,
            // it leaves through the catch below as an InvalidOperationException wrapping the
            // original.
            if (!item.Words.Any())
                throw new ArgumentException("Term must have at least one word", nameof(xmlElement));
        }
        catch (Exception e)
        {
            throw new InvalidOperationException("Caught exception while constructing PolicyEngine.Item", e);
        }

        return item;
    }

    private static TermType GetTermType(XElement xmlElement)
    {
        TermType termType = TermTypeWhenNotSpecified;

        if (xmlElement.Element("TermType") != null)
            termType = xmlElement.ReadElementAsEnum<TermType>("TermType");

        return termType;
    }

    public bool HasTrigger(Triggers trigger)
    {
        // True when any bit of trigger is set in this item's Triggers, so asking for two flags at
        // once succeeds if the item has either.
        return (Triggers & trigger) != 0;
    }

    private readonly ItemOverlay _itemOverlay;
    private readonly MasterItem _masterItem;

    /// <summary>
    /// Serialise item overlay
    /// </summary>
    public XElement? SerialiseOverlay()
    {
        // Returns null while the item is enabled, so only disabled items contribute an overlay
        // element.
        return _itemOverlay.Serialise();
    }

    /// <summary>
    /// Deserialise item overlay
    /// </summary>
    public void DeserialiseOverlay(XElement element)
    {
        _itemOverlay.Deserialise(element);
    }
}

public class ItemOverlay
{
    public ItemOverlay(Guid masterId)
    {
        _masterId = masterId;
    }

    public bool Enabled
    {
        get => _enabled;
        set => _enabled = value;
    }

    public XElement? Serialise()
    {
        // An overlay is written only when it differs from the default, that is when disabled, as
        // ItemOverlay with MasterUUID and Enabled false.
        return !HasChanges ? null : new XElement("ItemOverlay",
            new XElement("MasterUUID", _masterId),
            new XElement("Enabled", Enabled));
    }

    private bool HasChanges => !_enabled;
    
    public void Deserialise(XElement element)
    {
        // Only Enabled is read; any MasterUUID in the element isn't compared with this overlay's
        // id.
        var enabledElement = element.Element("Enabled");
        if (enabledElement != null)
            Enabled = bool.Parse(enabledElement.Value);
    }
    
    private readonly Guid _masterId;
    private bool _enabled = EnabledDefault;
    private const bool EnabledDefault = true;
}

public class ManagedPolicies : IEnumerable<ManagedPolicy>
{
    /// <summary>
    /// Static, so every ManagedPolicies instance shares these two locks, one per cache file.
    /// </summary>
    private static readonly object PolicyCacheLock = new();
    private static readonly object OverlayCacheLock = new();

    /// <summary>
    /// Each flag says whether its temp file holds current XML; enable and disable clear both, since
    /// Item.Serialise also writes Enabled.
    /// </summary>
    private bool _cachedPoliciesXMLValid;
    private bool _cachedOverlaysXMLValid;
    
    public static ManagedPolicies FromXmlString(string xml)
    {
        return Deserialise(XDocument.Parse(xml));
    }

    public static ManagedPolicies Deserialise(XDocument document)
    {
        var rootName = document?.Root?.Name;
        if (rootName != "ManagedPolicies")
            throw new ArgumentException($"Invalid element type '{rootName}', expected 'ManagedPolicies'", nameof(document));

        // A null document or root yields a null name and throws the same ArgumentException; the
        // constructor's ToList deserialises each ManagedPolicy child at once.
        return new ManagedPolicies(document!.Root!.Elements("ManagedPolicy").Select(ManagedPolicy.Deserialise));
    }

    private string _policyCacheFilename = "";
    private string _overlayCacheFilename = "";
    
    /// <summary>
    /// This constructor sets no provider or logger, so the XML methods serialise on every call and
    /// never touch temp files.
    /// </summary>
    public ManagedPolicies(IEnumerable<ManagedPolicy> managedPolicies)
    {
        Policies = managedPolicies.ToList();
        _cachedPoliciesXMLValid = false;
        _cachedOverlaysXMLValid = false;
    }

    public ManagedPolicies(ISimpleLogger logger, IEnumerable<ManagedPolicy> managedPolicies, TempFileProvider tempFileProvider)
    {
        Logger = logger;
        TempFileProvider = tempFileProvider;
        Policies = managedPolicies.ToList();
        _cachedPoliciesXMLValid = false;
        _cachedOverlaysXMLValid = false;
    }

    public void Add(ManagedPolicy policy)
    {
    }

    private ISimpleLogger Logger { get; }

    public TempFileProvider TempFileProvider { get; }

    public IEnumerable<ManagedPolicy> Policies { get; private set; }

    public XDocument Serialise()
    {
        return new XDocument(new XDeclaration("1.0", "utf-8", null),
            new XElement("ManagedPolicies", Policies.Select(p => p.Serialise())));
    }

    public IEnumerator<ManagedPolicy> GetEnumerator()
    {
        return Policies.GetEnumerator();
    }

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
    {
        return Policies.GetEnumerator();
    }

    public string ToXmlString(Encoding encoding, bool indent = false, string indentChars = "")
    {
        // With no provider the document is serialised directly. Otherwise the text is written once
        // under the lock and read back from the file; while the flag stays set, later calls return
        // that text whatever encoding or indent they pass.
        if (TempFileProvider == null)
            return XmlUtilities.ToXmlString(encoding, Serialise(), indent, indentChars);
        lock (PolicyCacheLock)
        {
            if (!_cachedPoliciesXMLValid)
            {
                CreateTempFiles();
                File.WriteAllText(_policyCacheFilename, XmlUtilities.ToXmlString(encoding, Serialise(), indent, indentChars));
                _cachedPoliciesXMLValid = true;
            }
            return File.ReadAllText(_policyCacheFilename);
        }
    }

    private XDocument SerialiseOverlays()
    {
        return new XDocument(new XDeclaration("1.0", "utf-8", null),
            new XElement("ManagedPoliciesOverlays", Policies.Select(p => p.SerialiseOverlay())));
    }

    public string OverlaysToXmlString(Encoding encoding, bool indent = false, string indentChars = "")
    {
        // Same caching as ToXmlString, using the overlay file, flag and lock.
        if (TempFileProvider == null)
            return XmlUtilities.ToXmlString(encoding, SerialiseOverlays(), indent, indentChars);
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
        // Marks only the overlay cache stale before parsing.
        _cachedOverlaysXMLValid = false;
        var managedPolicyOverlays = XDocument.Parse(xml);
        foreach (var policy in Policies)
        {
            // Matches by exact string against Uuid.ToString(), i.e. lowercase with hyphens; the
            // first match is applied and policies without one are left as they are.
            XElement? overlayElement = managedPolicyOverlays?.Root?.Elements("ManagedPolicyOverlay")
                .FirstOrDefault(o => o.Element("MasterManagedPolicyUUID")?.Value == policy.Uuid.ToString());
            
            if (overlayElement != null)
                policy.DeserialiseOverlay(overlayElement);
        }
    }

    /// <summary>
    /// Caches are cleared even when the ids don't parse or no item matches, in which case nothing
    /// else changes.
    /// </summary>
    public void EnableItem(string policyId, string itemId)
    {
        _cachedPoliciesXMLValid = false;
        _cachedOverlaysXMLValid = false;
        var item = FindItem(policyId, itemId);
        if (item != null)
            item.Enabled = true;
    }

    public void DisableItem(string policyId, string itemId)
    {
        _cachedPoliciesXMLValid = false;
        _cachedOverlaysXMLValid = false;
        var item = FindItem(policyId, itemId);
        if (item != null)
            item.Enabled = false;
    }

    public void EnableItem(Item? item)
    {
        _cachedPoliciesXMLValid = false;
        _cachedOverlaysXMLValid = false;
        if (item != null)
            item.Enabled = true;
    }
        
    public void DisableItem(Item? item)
    {
        _cachedPoliciesXMLValid = false;
        _cachedOverlaysXMLValid = false;
        if (item != null)
            item.Enabled = false;
    }

    private Item? FindItem(string policyId, string itemId)
    {
        // Both ids must parse as GUIDs; the first policy with that Uuid is then searched for the
        // first item with the item Uuid, giving null at any miss.
        if (!Guid.TryParse(itemId, out var itemGuid) || !Guid.TryParse(policyId, out var policyGuid))
            return null;
        var policy = Policies.FirstOrDefault(policy => policy.Uuid == policyGuid);
        return policy == null ? null : policy.Items.FirstOrDefault(item => item.Uuid == itemGuid);
    }
    
    private void CreateTempFiles()
    {
        // Both filenames are requested together the first time either cache is filled; the empty
        // policy filename is the only check, so later calls reuse the pair.
        if (string.IsNullOrEmpty(_policyCacheFilename))
        {
            _policyCacheFilename = TempFileProvider.GetTempFile();
            _overlayCacheFilename = TempFileProvider.GetTempFile();
            Logger.Log("Created Temp file: " + _policyCacheFilename);
            Logger.Log("Created Temp file: " + _overlayCacheFilename);
        }
    }

    ~ManagedPolicies()
    {
        // Deletes both temp files at finalisation; with no provider nothing is deleted.
        TempFileProvider?.DeleteTempFile(_policyCacheFilename);
        TempFileProvider?.DeleteTempFile(_overlayCacheFilename);
    }
}
