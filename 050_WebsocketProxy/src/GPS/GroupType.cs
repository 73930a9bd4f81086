/*
 * Group kinds numbered 0 to 5 in declaration order; EntireNetwork is the default.
 */
namespace WebsocketProxy.GPS;

public enum GroupType
{
	EntireNetwork,
	BuiltinUserGroup,
	BuiltinComputerGroup,
	UserGroup,
	ComputerGroup,
	GroupUnknown,
}
