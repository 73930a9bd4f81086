/*
 * Resizes a bitmap into a new one and wraps it behind IImage for JPEG output.
 */
namespace EduPro.Client.RemoteControl
{
    using System.Drawing;
    using System.IO;
    using System.Drawing.Imaging;

    internal class ImageResizer : IImageResizer
    {
        public IImage Resize(Bitmap bitmap, int width, int height)
        {
            // The new Bitmap is separate from the source, and the caller owns and disposes it.
            return new ImageWrapper(new Bitmap(bitmap, width, height));
        }
    }

    internal class ImageWrapper : IImage
    {
        public Bitmap Bitmap { get; set; }

        public ImageWrapper(Bitmap bitmap)
        {
            Bitmap = bitmap;
        }

        public void Save(Stream stream, ImageFormat format)
        {
            // The format argument is ignored; the output is always JPEG.
            Bitmap.Save(stream, ImageFormat.Jpeg);
        }
    }
}
