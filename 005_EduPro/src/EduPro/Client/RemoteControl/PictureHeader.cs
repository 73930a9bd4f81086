/*
 * Keeps six 16-bit picture fields in a 12-byte array, Data, so the header can be sent or read as
 * raw bytes. The fields are X and Y position, width, height, screen width and screen height, at
 * offsets 0 to 10. Setters cast to ushort and getters read a signed Int16, so a stored value above
 * 32767 reads back negative.
 */
using System;

namespace EduPro.Client.RemoteControl
{
    public class PictureHeader
    {
        public const int SizeOfHeader = 12;

        /// <summary>
        /// Subclasses replace it with a whole message body; the header accessors only touch its
        /// first 12 bytes.
        /// </summary>
        public byte[] Data;

        public PictureHeader()
        {
            Data = new byte[SizeOfHeader];
        }

        public byte[] HeaderBytes => Data.SubArray(0, SizeOfHeader);

        public int XPosition
        {
            get => BitConverter.ToInt16(Data, 0);
            set => Data.Set((ushort) value, 0);
        }

        public int YPosition
        {
            get => BitConverter.ToInt16(Data, 2);
            set => Data.Set((ushort) value, 2);
        }

        public int Width
        {
            get => BitConverter.ToInt16(Data, 4);
            set => Data.Set((ushort) value, 4);
        }

        /// <summary>
        /// Twice Width, for example 200 for a width of 100.
        /// </summary>
        public int WidthInBytes => Width * 2;

        public int Height
        {
            get => BitConverter.ToInt16(Data, 6);
            set => Data.Set((ushort) value, 6);
        }

        public int ScreenWidth
        {
            get => BitConverter.ToInt16(Data, 8);
            set => Data.Set((ushort) value, 8);
        }

        public int ScreenHeight
        {
            get => BitConverter.ToInt16(Data, 10);
            set => Data.Set((ushort) value, 10);
        }

        public override string ToString()
        {
            return $"{nameof(XPosition)}: {XPosition}, " +
                   $"{nameof(YPosition)}: {YPosition}, " +
                   $"{nameof(Width)}: {Width}, " +
                   $"{nameof(Height)}: {Height}, " +
                   $"{nameof(ScreenWidth)}: {ScreenWidth}, " +
                   $"{nameof(ScreenHeight)}: {ScreenHeight}";
        }
    }
}
