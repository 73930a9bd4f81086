/*
 * It has no members, so any event payload deserialized into it is discarded.
 */
namespace Clever
{
	public class EventData
	{

	}
}
