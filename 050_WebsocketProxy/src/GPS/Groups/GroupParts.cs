using System;
using System.ComponentModel;
using System.Xml.Serialization;

namespace WebsocketProxy.GPS.Groups
{
    /// <summary>
    /// The name and type of a group
    /// </summary>
    [Serializable()]
    [DesignerCategory("code")]
    [XmlType(AnonymousType = true)]
    public class cGroupNameAndType
    {
        public string GroupGUID { get; set; }

        public string GroupName { get; set; }

        public GroupType GroupType { get; set; }

        public GroupOrigin GroupOrigin { get; set; }
    }

    /// <summary>
    /// One member of a group
    /// </summary>
    [Serializable()]
    [DesignerCategory("code")]
    [XmlType(AnonymousType = true)]
    public class clsGroupMember
    {
        public string MemberName { get; set; }

        public FilterType MemberFilterType { get; set; }

        /// <summary>
        /// Minutes since the epoch at which the member is removed, -1 for never.
        /// </summary>
        public int MemberRemoveAtTime { get; set; }

        public string MemberWhyAdded { get; set; }
    }

    /// <summary>
    /// Where a group member is shown on the console
    /// </summary>
    [Serializable()]
    [DesignerCategory("code")]
    [XmlType(AnonymousType = true)]
    public class clsGroupMemberPosition
    {
        public string MemberName { get; set; }

        public int PositionX { get; set; }

        public int PositionY { get; set; }
    }

    /// <summary>
    /// A time span in which a scheduled group policy is in force, in minutes since Sunday midnight
    /// </summary>
    [Serializable()]
    [DesignerCategory("code")]
    [XmlType(AnonymousType = true)]
    public class clsGroupPolicySchedule
    {
        public int StartTime { get; set; }

        public int EndTime { get; set; }
    }

    /// <summary>
    /// How users log into a pin group
    /// </summary>
    [Serializable()]
    [DesignerCategory("code")]
    [XmlType(AnonymousType = true)]
    public class cPinGroupLoginAttributes
    {
        public string LoginDomain { get; set; }

        public AuthenticationTypes AuthenticationType { get; set; }
    }
}
