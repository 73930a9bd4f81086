/*
 * Names the three mouse buttons; with no explicit values, Left is 0, Middle is 1 and Right is 2.
 */
namespace EduPro.Client.RemoteControl
{
    public enum MouseButton
    {
        Left,
        Middle,
        Right
    }
}
