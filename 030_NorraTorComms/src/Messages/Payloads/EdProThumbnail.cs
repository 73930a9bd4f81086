/*
 * Thumbnail bytes after base64 decoding, plus the size that gets packed into the 16-bit width and
 * height header fields.
 */
namespace NorraTor.Comms.Messages.Payloads
{
    internal class EdProThumbnail
    {
        public byte[] Data { get; }
        public int Width { get; }
        public int Height { get; }

        public EdProThumbnail(byte[] data, int width, int height)
        {
            Data = data;
            Width = width;
            Height = height;
        }
    }

}
