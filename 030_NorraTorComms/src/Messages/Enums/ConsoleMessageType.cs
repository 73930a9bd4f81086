/*
 * Packet types, read as a 32-bit integer at byte 4 of each console packet; SendThumbnail writes
 * PICTUREDATA there too.
 */
namespace NorraTor.Comms.Messages.Enums
{
    public enum ConsoleMessageType
    {
        PICTUREDATA = 0x0737,
        KEYBDOPERATION = 0x073C,
        MOUSEOPERATION = 0x073D,
        MESSAGEDATA = 0x073F,
        REPORTCURSORPOSITION = 0x074D
    }
}
