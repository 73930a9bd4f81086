/*
 * Turns one browser mouse event into a 24-byte payload for the remote side, or into a null Payload
 * when the event can't be mapped. The constructor builds Payload once. Build asks
 * ConvertTypeToFlags for the flag bytes, which are chosen first by the event type string and then
 * by the button number through the static lookup tables. It then appends both pointer coordinates,
 * rescaled from browser size to remote size, and a zero wheel field.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using log4net;
using static System.Reflection.MethodBase;

namespace EduPro.Client.RemoteControl
{
    public class MouseEventMessage
    {
        private static readonly ILog Log = LogManager.GetLogger(GetCurrentMethod().DeclaringType);

        private static readonly byte[] PayloadInitialHeader = {0x14, 0x00, 0x00, 0x00};

        private static readonly byte[] PayloadInternalHeader = {0x10, 0x00, 0x00, 0x00};

        private static readonly byte[] MouseCode = {0x3d, 0x07, 0x00, 0x00};

        private static readonly byte[] Wheel = new byte[4];

        private static readonly MouseFlagsLookup MouseMoveEventLookup = new MouseMoveLookup();
        private static readonly MouseFlagsLookup DownEventLookup = new MouseDownLookup();
        private static readonly MouseFlagsLookup UpEventLookup = new MouseUpLookup();

        /// <summary>
        /// Keys must match the event type exactly, including case; any other type, such as "click",
        /// finds no lookup and so gives a null Payload.
        /// </summary>
        private static readonly Dictionary<string, MouseFlagsLookup> MouseEventLookup =
            new Dictionary<string, MouseFlagsLookup>
            {
                {"mousemove", MouseMoveEventLookup},
                {"mousedown", DownEventLookup},
                {"mouseup", UpEventLookup}
            };


        private readonly MouseEventData _data;

        private readonly MouseDimension _xDimension;
        private readonly MouseDimension _yDimension;

        public MouseEventMessage(MouseEventData data, MouseDimension xDimension, MouseDimension yDimension)
        {
            _data = data;
            _xDimension = xDimension;
            _yDimension = yDimension;
            Payload = Build();
        }

        public byte[] Payload { get; }

        /// <summary>
        /// Maps a browser coordinate proportionally onto the remote view: pointer 250 in a 500-wide
        /// browser view with a 1920-wide remote view gives 250 / 500 * 1920 = 960.
        /// </summary>
        public static double CalculateAdjustedPosition(MouseDimension dimension)
        {
            return dimension.PointerPosition / dimension.BrowserViewSize * dimension.RemoteViewSize;
        }

        /// <summary>
        /// Returns the flag value as four bytes in machine byte order, or null when either the type
        /// or the button has no entry; for example "mousedown" with button 2 gives 8.
        /// </summary>
        private byte[] ConvertTypeToFlags()
        {
            if (MouseEventLookup.TryGetValue(_data.Type, out var lookup) &&
                lookup.TryGetValue(_data.Button, out var flags))
            {
                Log.InfoFormat("Convert: '{0}' to binary flags", flags);
                return BitConverter.GetBytes(flags);
            }

            Log.WarnFormat("Not converting: {0} to flags", _data);
            return null;
        }

        private byte[] Build()
        {
            var flags = ConvertTypeToFlags();

            if (flags == null)
            {
                return null;
            }

            // The layout is 4+4+4+4 bytes of headers, code and flags, then 2 bytes each for X and
            // Y, then 4 zero wheel bytes, for 24 bytes in all.
            return PayloadInitialHeader
                .Concat(PayloadInternalHeader)
                .Concat(MouseCode)
                .Concat(flags)
                .Concat(XPosition())
                .Concat(YPosition())
                .Concat(Wheel)
                .ToArray();
        }

        private byte[] XPosition()
        {
            // The cast to short truncates toward zero, so 959.7 becomes 959.
            return BitConverter.GetBytes((short) CalculateAdjustedPosition(_xDimension));
        }

        private byte[] YPosition()
        {
            return BitConverter.GetBytes((short) CalculateAdjustedPosition(_yDimension));
        }

        private class MouseFlagsLookup
        {
            /// <summary>
            /// Set by the down and up subclasses; the move subclass overrides TryGetValue and never
            /// reads it.
            /// </summary>
            protected Dictionary<int, int> Lookup { private get; set; }

            public virtual bool TryGetValue(int button, out int value)
            {
                return Lookup.TryGetValue(button, out value);
            }
        }

        private class MouseMoveLookup : MouseFlagsLookup
        {
            /// <summary>
            /// Every button value maps to flag 1, so a mousemove always converts.
            /// </summary>
            public override bool TryGetValue(int button, out int value)
            {
                value = 1;
                return true;
            }
        }

        private class MouseDownLookup : MouseFlagsLookup
        {
            public MouseDownLookup()
            {
                Lookup = new Dictionary<int, int>
                {
                    {0, 2},
                    {1, 32},
                    {2, 8}
                };
            }
        }

        private class MouseUpLookup : MouseFlagsLookup
        {
            public MouseUpLookup()
            {
                Lookup = new Dictionary<int, int>
                {
                    {0, 4},
                    {1, 64},
                    {2, 16}
                };
            }
        }
    }
}
