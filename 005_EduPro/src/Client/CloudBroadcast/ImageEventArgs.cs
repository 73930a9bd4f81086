namespace Client.CloudBroadcast
{
    public class ImageEventArgs
    {
        public ImageEventArgs(byte[] image, int imageSize)
        {
            Image = image;
            ImageSize = imageSize;
        }

        public byte[] Image { get; }
        public int ImageSize { get; }
    }
}
