/*
 * Attributes a filter can match on, numbered from zero in declaration order, so inserting a member
 * renumbers the later ones.
 */
namespace WebsocketProxy.GPS;

public enum FilterType
{
	Computer_Name,
	Username,
	Full_Name,
	AD_Group,
	IP_Address,
	MAC_Address,
	Operating_System,
	Taltetra_Version,
	Host_Name,
	Windows_Session_ID,
	Type_Of_Client,
	Domain_Name,
	PinGroupMember,
	Public_IP,
}
