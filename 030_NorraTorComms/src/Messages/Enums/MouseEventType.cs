/*
 * Mouse event codes. ConnectionManager casts the 16-bit value at offset 8 of a console mouse
 * packet to this enum and forwards only the up and wheel codes.
 */
namespace NorraTor.Comms.Messages.Enums
{
    public enum MouseEventType
    {
        Movement = 0x0001,
        LeftClickDwn = 0x0002,
        LeftClickUp = 0x0004,
        RightClickDwn = 0x0008,
        RightClickUp = 0x0010,
        MiddleClickDown = 0x0020,
        MiddleClickUp = 0x0040,
        WheelMovement = 0x00000800
    }
}
