/*
 * Actions for blocked items, numbered from zero so Not_Set is the default.
 */
namespace WebsocketProxy.GPS;

public enum BlockedItemActionType
{
	Not_Set,
	Ban_Internet,
	Lock_Screen,
	Log_Off,
	Record_Screen,
	Take_Screen_Shot,
	Email_Alert,
	Send_Msg,
}
