/*
 * Mouse event sent to the client. The position and wheel values come from the 16-bit fields at
 * offsets 12, 14 and 16 of a console mouse packet.
 */
using NorraTor.Comms.Messages.Enums;
using System;

namespace NorraTor.Comms.Messages.Payloads
{
    public class MouseEvent
    {
        public MouseEventType Type { get; }
        public int XPosition { get; }
        public int YPosition { get; }
        public int WheelDirection { get; }

        public MouseEvent(MouseEventType type, int xPosition, int yPosition, int wheelDirection)
        {
            this.Type = type;
            this.XPosition = xPosition;
            this.YPosition = yPosition;
            this.WheelDirection = wheelDirection;
        }
    }
}
