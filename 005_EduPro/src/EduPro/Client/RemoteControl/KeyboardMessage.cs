/*
 * Builds the 18-byte payload for one keyboard key event sent to the remote control side. The
 * constructor stores the key code and the direction, then builds Payload once, so the bytes never
 * change afterwards. Header is a separate settable property and is not part of the bytes.
 */
using System;
using System.Linq;
using log4net;
using static System.Reflection.MethodBase;

namespace EduPro.Client.RemoteControl
{
    public class KeyboardMessage : IRemoteControlMessage
    {
        private static readonly ILog Log = LogManager.GetLogger(GetCurrentMethod().DeclaringType);

        private static readonly byte[] PayloadInitialHeader = {0x0E, 0x00, 0x00, 0x00};

        private static readonly byte[] PayloadInternalHeader = {0x0a, 0x0, 0x0, 0x0};

        // 60 - packet type 00000060
        // 7  - mi type = keyboard
        private static readonly byte[] KeyboardMouseCode = {0x3c, 0x07, 0x00, 0x00};

        private static readonly byte[] KeyDown = {0x01, 0x00};

        private static readonly byte[] KeyUp = new byte[2];

        private readonly bool _downEvent;
        private readonly short _keyCode;

        public KeyboardMessage(short keyCode, bool downEvent)
        {
            _keyCode = keyCode;
            _downEvent = downEvent;
            Payload = Build();
        }

        public MessageHeader Header { get; set; }
        public byte[] Payload { get; }

        /// <summary>
        /// Concatenates 4+4+4+2+2+2 = 18 bytes in this order: the three constant headers, the
        /// two-byte down or up marker, the key code from BitConverter in machine byte order, and
        /// the two bytes from ToShiftCtrlAltArray.
        /// </summary>
        private byte[] Build()
        {
            var keyEvent = _downEvent ? KeyDown : KeyUp;
            var key = BitConverter.GetBytes(_keyCode);
            var shiftCtrlAlt = ToShiftCtrlAltArray;

            return PayloadInitialHeader
                .Concat(PayloadInternalHeader)
                .Concat(KeyboardMouseCode)
                .Concat(keyEvent)
                .Concat(key)
                .Concat(shiftCtrlAlt)
                .ToArray();
        }

        private byte[] ToShiftCtrlAltArray => new byte[] {0x07, 0x00};
    }
}
