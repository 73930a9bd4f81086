/*
 * Takes a Bitmap and returns an IImage for the requested width and height.
 */
using System.Drawing;

namespace EduPro.Client.RemoteControl
{
    public interface IImageResizer
    {
        IImage Resize(Bitmap bitmap, int width, int height);
    }
}
