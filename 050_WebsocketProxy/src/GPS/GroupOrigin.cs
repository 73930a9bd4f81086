/*
 * Group origins with explicit, non-sequential numbers; UnSet is 0 and thus the default.
 */
namespace WebsocketProxy.GPS;

public enum GroupOrigin
{
	UnSet = 0,
	Taltetra = 36,
	SIS = 24,
	Google = 25,
}
