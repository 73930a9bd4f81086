/*
 * Holds a thumbnail's width and height with its image data stored as a string rather than bytes.
 */
namespace WebsocketProxy.DTO
{
    internal class Thumbnail
    {
        public int Width { get; }

        public int Height { get; }

        public string ThumbnailData { get; }

        public Thumbnail(int width, int height, string thumbnailData)
        {
            Width = width;
            Height = height;
            ThumbnailData = thumbnailData;
        }
    }
}
