/*
 * Two term kinds; Hashed is 0 and so the default.
 */
namespace WebsocketProxy.GPS.ManagedPolicies;

public enum TermType
{
	Hashed,
	Encrypted,
}
