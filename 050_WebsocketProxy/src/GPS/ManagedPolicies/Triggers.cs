/*
 * Trigger bit flags that combine by OR; All is 1 | 2 | 4 | 8, which is 15.
 */
namespace WebsocketProxy.GPS.ManagedPolicies;

[Flags]
public enum Triggers
{
	None = 0,
	Content = 1,
	Word = 2,
	Caption = 4,
	Url = 8,
	All = Content | Word | Caption | Url,
}
