/*
 * Policy actions numbered 0 to 21 in declaration order, with Nothing_Set as the default; inserting
 * or reordering members shifts the later numbers.
 */
namespace WebsocketProxy.GPS;

public enum PolicyActionType
{
	Nothing_Set,
	Mute_Sound,
	Disable_Printing,
	Run_File,
	Lock_Screen,
	Disable_Internet,
	Shutdown_Computer,
	Logoff_User,
	Disable_Removable_Media,
	Wake_On_Lan,
	Mimic_Script,
	Force_Google_Safe_Search,
	Perform_Inventory,
	Logon_User,
	Hibernate,
	Standby,
	Turn_Off_Monitor,
	Youtube_Edu_Redirect,
	Send_Msg,
	Enable_USB_Management,
	Encrypted_USB_Drives_Only,
	Disable_Monitoring,
}
