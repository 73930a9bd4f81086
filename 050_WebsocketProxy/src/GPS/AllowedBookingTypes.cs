/*
 * Lists booking kinds, numbered from zero in declaration order, so Single_PC is the default.
 */
namespace WebsocketProxy.GPS;

public enum AllowedBookingTypes
{
	Single_PC,
	Room,
	Drop_In,
	Drop_In_Room,
	Unavailable,
}
