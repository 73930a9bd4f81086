using System;
using System.ComponentModel;
using System.Xml.Serialization;

namespace WebsocketProxy.GPS.Groups
{
    /// <summary>
    /// Basic group object
    /// </summary>
    [Serializable()]
    [DesignerCategory("code")]
    [XmlType(AnonymousType = true)]
    public class clsGroup
    {
        /// <summary>
        /// Whether the group is a pin group
        /// </summary>
        public bool IsPinGroup { get; set; }

        /// <summary>
        /// Whether the group is a personal group
        /// </summary>
        public bool PersonalGroup { get; set; }

        /// <summary>
        /// Response status for pin groups.
        /// </summary>
        public GroupStatus Status { get; set; }

        /// <summary>
        /// State of the group
        /// </summary>
        public GroupState State { get; set; }

        /// <summary>
        /// The default amount of credits the user is to start with when logging into this pin group.
        /// </summary>
        public int pCreditDefaultCredits { get; set; }

        /// <summary>
        /// How much credits should be recharged.
        /// </summary>
        public int pCreditRechargeAmount { get; set; }

        /// <summary>
        /// State whether credits should be recharged or not.
        /// </summary>
        public int pCreditRechargeOn { get; set; }

        /// <summary>
        /// State whether credits should be recharged upto the predefined "default credits" value, or upto the maximum set in "Max Credits."
        /// </summary>
        public int pCreditRechargeToMaximum { get; set; }

        /// <summary>
        /// The groups background image.
        /// </summary>
        public string GroupBackgroundImage { get; set; }

        /// <summary>
        /// The name and type of the group.
        /// </summary>
        public cGroupNameAndType GroupNameAndType { get; set; }

        /// <summary>
        /// The color the group should have.
        /// </summary>
        public int GroupColor { get; set; }

        /// <summary>
        /// Specific attributes for the pin group.
        /// </summary>
        public cPinGroupAttributes PinGroupAttributes { get; set; }

        /// <summary>
        /// List of group members
        /// </summary>
        [XmlArrayItem("clsGroupMember", IsNullable = false)]
        public clsGroupMember[] GroupMembers { get; set; }

        /// <summary>
        /// Policies to enforce on group members
        /// </summary>
        [XmlArrayItem("clsGroupPolicy", IsNullable = false)]
        public clsGroupPolicy[] GroupPolicies { get; set; }

        /// <summary>
        /// Positions of the group members
        /// </summary>
        [XmlArrayItem("clsGroupMemberPosition", IsNullable = false)]
        public clsGroupMemberPosition[] GroupMemberPositions { get; set; }

        public GroupPriorityType GroupPriority { get; set; }
    }

    [Serializable()]
    [DesignerCategory("code")]
    [XmlType(AnonymousType = true)]
    public class cPinGroupAttributes
    {
        /// <summary>
        /// Pin code of the pin group.
        /// </summary>
        public string PinCode { get; set; }

        /// <summary>
        /// Display name of the pin group.
        /// </summary>
        public string PinGroupDisplayName { get; set; }

        /// <summary>
        /// Who created the pin group.
        /// </summary>
        public string GroupCreatedBy { get; set; }

        /// <summary>
        /// Time and date the pin group create was created.
        /// </summary>
        public string GroupCreateTimeStamp { get; set; }

        /// <summary>
        /// The pin group owner
        /// </summary>
        public string PinGroupOwner { get; set; }

        /// <summary>
        /// The pin groups type, this decides the login process for the pin group.
        /// Pin group can use the default login window, user based login window, windows login window and badge login window.
        /// </summary>
        public PinGroupType PinGroupType { get; set; }

        /// <summary>
        /// The pin groups login attributes
        /// </summary>
        public cPinGroupLoginAttributes PinGroupLoginAttributes { get; set; }
    }

    [Serializable()]
    [DesignerCategory("code")]
    [XmlType(AnonymousType = true)]
    public class clsGroupPolicy
    {
        /// <summary>
        /// Policy display name
        /// </summary>
        public string PolicyName { get; set; }
        public string ManagedPolicyUuid { get; set; }
        public PolicyState PolicyStatus { get; set; }
        public clsGroupPolicySchedule[] PolicySchedules { get; set; }

        [XmlIgnore]
        public bool IsManagedPolicy { get => !string.IsNullOrEmpty(ManagedPolicyUuid); }

        [XmlIgnore]
        public PolicyState CurrentPolicyStatus
        {
            get
            {
                if (PolicyStatus == PolicyState.Enabled)
                {
                    return PolicyState.Enabled;
                }

                if (PolicyStatus == PolicyState.Scheduled)
                {
                    // Get the time in minutes since sunday midnight so that it is easy to check against as all the other times are minutes since sunday midnight as well.
                    int currentTime = Utilities.Time.MinutesSinceSundayMidnight();
                    foreach (var schedule in PolicySchedules)
                    {
                        if (schedule.StartTime <= currentTime && schedule.EndTime > currentTime)
                        {
                            return PolicyState.Enabled;
                        }
                    }
                }

                return PolicyState.Disabled;
            }
        }
    }
}
