/*
 * Two answers where No is 0, and so the default, and Yes is 1.
 */
namespace WebsocketProxy.GPS;

public enum AnswerType
{
	No,
	Yes,
}
