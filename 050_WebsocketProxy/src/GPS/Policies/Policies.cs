/*
 * Plain data classes shaped for XmlSerializer, describing policies as arrays of block, allow,
 * white, action and setting items. clsPolicies is the top-level container with a saved-by string
 * and an array of clsPolicy; each clsPolicy holds its item arrays, and each clsBlockListItem holds
 * its own array of actions. The classes hold no logic, so the XML read and written depends only on
 * these names, types and attributes.
 */
namespace WebsocketProxy.GPS.Policies;

[System.Serializable]
[System.ComponentModel.DesignerCategory("code")]
[System.Xml.Serialization.XmlType(AnonymousType = true)]
public class clsBlockListItem
{
    /// <summary>
    /// Each public property maps to an element of the same name, so renaming one changes the XML it
    /// reads and writes.
    /// </summary>
    public string ItemName { get; set; }

    public AnswerType BlockedCaption { get; set; }

    public AnswerType BlockedContent { get; set; }

    public AnswerType BlockedURL { get; set; }

    public AnswerType BlockedFile { get; set; }

    public AnswerType MetroAppBlock { get; set; }

    public AnswerType BlockedWord { get; set; }

    public AnswerType BlockedEmailText { get; set; }

    public SeverityLevel BlockSeverityLevel { get; set; }

    public AnswerType BlockedWindowClass { get; set; }

    public AnswerType MaskBlock { get; set; }

    public AnswerType MaskAll { get; set; }

    public AnswerType DetectOnly { get; set; }

    public string WhoAddedItem { get; set; }

    public string ItemDescription { get; set; }

    public AnswerType AlertConsoles { get; set; }

    public string AlertConsoleGroup { get; set; }

    public string ItemNameToCompare { get; set; }

    /// <summary>
    /// Written inside a PerformActions element, with one clsBlockListItemAction element per entry.
    /// </summary>
    [System.Xml.Serialization.XmlArrayItem("clsBlockListItemAction", IsNullable = false)]
    public clsBlockListItemAction[] PerformActions { get; set; }
}

[System.Serializable]
[System.ComponentModel.DesignerCategory("code")]
[System.Xml.Serialization.XmlType(AnonymousType = true)]
public class clsBlockListItemAction
{
    public BlockedItemActionType ActionType { get; set; }

    public string ActionParameters { get; set; }
}

public class clsPolicies
{
    public string VersionSavedBy { get; set; }

    /// <summary>
    /// The array goes inside PolicyList, with each policy as a clsPolicy element.
    /// </summary>
    [System.Xml.Serialization.XmlArrayItem("clsPolicy", IsNullable = false)]
    public clsPolicy[] PolicyList { get; set; }
}

[System.Serializable]
[System.ComponentModel.DesignerCategory("code")]
[System.Xml.Serialization.XmlType(AnonymousType = true)]
public class clsPolicy
{
    /// <summary>
    /// The element keeps the lowercase name expiryTime, and its value uses the XML date-time
    /// format.
    /// </summary>
    public System.DateTime expiryTime { get; set; }

    public AnswerType IsFederationPolicy { get; set; }

    public string PolicyName { get; set; }

    public PolicyType PolicyType { get; set; }

    /// <summary>
    /// Typed as object, so this class doesn't fix the shape of MimeList or FirewallList content.
    /// </summary>
    public object MimeList { get; set; }

    public object FirewallList { get; set; }

    /// <summary>
    /// Each list uses its item class name as the child element name inside the wrapper element.
    /// </summary>
    [System.Xml.Serialization.XmlArrayItem("clsAllowListItem", IsNullable = false)]
    public clsAllowListItem[] AllowList { get; set; }

    [System.Xml.Serialization.XmlArrayItem("clsBlockListItem", IsNullable = false)]
    public clsBlockListItem[] BlockList { get; set; }

    [System.Xml.Serialization.XmlArrayItem("clsWhiteListItem", IsNullable = false)]
    public clsWhiteListItem[] WhiteList { get; set; }

    [System.Xml.Serialization.XmlArrayItem("clsActionListItem", IsNullable = false)]
    public clsActionListItem[] ActionsList { get; set; }

    [System.Xml.Serialization.XmlArrayItem("clsSettingListItem", IsNullable = false)]
    public clsSettingListItem[] SettingsList { get; set; }
}

[System.Serializable]
[System.ComponentModel.DesignerCategory("code")]
[System.Xml.Serialization.XmlType(AnonymousType = true)]
public class clsSettingListItem
{
    public string WhoAddedItem { get; set; }

    public GroupSettingType SettingType { get; set; }

    /// <summary>
    /// Only an element spelled SettingParamaters, matching this property, is read into it.
    /// </summary>
    public string SettingParamaters { get; set; }
}

[System.Serializable]
[System.ComponentModel.DesignerCategory("code")]
[System.Xml.Serialization.XmlType(AnonymousType = true)]
public class clsWhiteListItem
{
    public string ItemName { get; set; }

    public string ItemNameToCompare { get; set; }

    public string WhoAddedItem { get; set; }

    /// <summary>
    /// These Allowed flags mirror the Blocked flags of clsBlockListItem, one AnswerType per kind of
    /// comparison.
    /// </summary>
    public AnswerType AllowedCaption { get; set; }

    public AnswerType AllowedContent { get; set; }

    public AnswerType AllowedURL { get; set; }

    public AnswerType AllowedFile { get; set; }

    public AnswerType AllowedWord { get; set; }

    public AnswerType AllowedWindowClass { get; set; }

    public AnswerType TakeScreenShot { get; set; }

    public AnswerType LogActivation { get; set; }

    public AnswerType Alert { get; set; }
}
