/*
 * Authentication options as bit flags that combine by bitwise OR; no member has the value 8.
 */
namespace WebsocketProxy.GPS;

[Flags]
public enum AuthenticationTypes
{
	None = 0,
	Secure = 1,
	Encryption = 2,
	/// <summary>
	/// Same value as Encryption, so the two cannot be told apart.
	/// </summary>
	SecureSocketsLayer = 2,
	ReadonlyServer = 4,
	Anonymous = 16,
	FastBind = 32,
	Signing = 64,
	Sealing = 128,
	Delegation = 256,
	ServerBind = 512,
}
