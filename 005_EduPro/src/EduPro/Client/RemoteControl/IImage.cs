/*
 * Holds a settable System.Drawing Bitmap and writes it to a stream in the chosen ImageFormat.
 */
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

namespace EduPro.Client.RemoteControl
{
    public interface IImage
    {
        Bitmap Bitmap { get; set; }

        void Save(Stream stream, ImageFormat format);
    }
}
