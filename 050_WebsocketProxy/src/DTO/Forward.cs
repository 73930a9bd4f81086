/*
 * Pairs a message string with an array of console ids; the class is internal to its assembly.
 */
namespace WebsocketProxy.DTO
{
    internal class Forward
    {
        public string Message { get; }
        public int[] ConsoleIds { get; }

        public Forward(string message, int[] consoleIds)
        {
            Message = message;
            ConsoleIds = consoleIds;
        }
    }
}
