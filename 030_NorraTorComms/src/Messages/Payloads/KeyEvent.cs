/*
 * Key event sent to the client. Key is empty when a key produces no character, and backspace or
 * delete carries " " with IsBackspace set.
 */
namespace NorraTor.Comms.Messages.Payloads
{
    public class KeyEvent
    {
        public string Key { get; }
        public bool IsBackspace { get; }

        public KeyEvent(string key, bool isBackspace)
        {
            Key = key;
            IsBackspace = isBackspace;
        }
    }
}
