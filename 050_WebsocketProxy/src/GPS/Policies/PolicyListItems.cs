namespace WebsocketProxy.GPS.Policies;

[System.Serializable]
[System.ComponentModel.DesignerCategory("code")]
[System.Xml.Serialization.XmlType(AnonymousType = true)]
public class clsAllowListItem
{
    public string ItemName { get; set; }

    public string ItemNameToCompare { get; set; }

    public string WhoAddedItem { get; set; }
}

[System.Serializable]
[System.ComponentModel.DesignerCategory("code")]
[System.Xml.Serialization.XmlType(AnonymousType = true)]
public class clsActionListItem
{
    public int PerformActionAt { get; set; }

    public int PerformActionUntil { get; set; }

    public string WhoAddedItem { get; set; }

    public PolicyActionType ActionType { get; set; }

    public string ActionParameters { get; set; }
}
