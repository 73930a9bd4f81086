/*
 * Builds the 24-byte payload for one wheel event. It uses the same layout as a mouse event, but
 * with WheelFlag as the flag field and the vertical wheel delta in the last four bytes. Any type
 * other than "wheel" gives a null Payload.
 */
using System;
using System.Linq;

namespace EduPro.Client.RemoteControl
{
    public class ScrollEventMessage
    {
        private const int WheelFlag = 2048;

        private static readonly byte[] PayloadInitialHeader = {0x14, 0x00, 0x00, 0x00};

        private static readonly byte[] PayloadInternalHeader = {0x10, 0x00, 0x00, 0x00};

        private static readonly byte[] MouseCode = {0x3d, 0x07, 0x00, 0x00};

        private static readonly byte[] Wheel = new byte[4];

        private readonly string _type;
        private readonly int _wheelDeltaY;
        private readonly MouseDimension _xDimension;
        private readonly MouseDimension _yDimension;

        public ScrollEventMessage(string type, int wheelDeltaY, MouseDimension xDimension, MouseDimension yDimension)
        {
            _type = type;
            _wheelDeltaY = wheelDeltaY;
            _xDimension = xDimension;
            _yDimension = yDimension;
            Payload = Build();
        }

        public byte[] Payload { get; }
        
        private byte[] Build()
        {
            // The comparison is exact and case-sensitive.
            if (_type != "wheel")
            {
                return null;
            }

            // The delta is written as a four-byte int in machine byte order, keeping its sign.
            return PayloadInitialHeader
                .Concat(PayloadInternalHeader)
                .Concat(MouseCode)
                .Concat(BitConverter.GetBytes(WheelFlag))
                .Concat(XPosition())
                .Concat(YPosition())
                .Concat(BitConverter.GetBytes(_wheelDeltaY))
                .ToArray();
        }

        private byte[] XPosition()
        {
            return BitConverter.GetBytes((short) CalculateAdjustedPosition(_xDimension));
        }

        private byte[] YPosition()
        {
            return BitConverter.GetBytes((short) CalculateAdjustedPosition(_yDimension));
        }

        /// <summary>
        /// Uses the same proportional mapping as MouseEventMessage: pointer 100 in a 400-wide
        /// browser view onto an 800-wide remote view gives 200. The callers' cast to short then
        /// truncates any fraction.
        /// </summary>
        public static double CalculateAdjustedPosition(MouseDimension dimension)
        {
            return dimension.PointerPosition / dimension.BrowserViewSize * dimension.RemoteViewSize;
        }
    }
}
