using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;

namespace NorraTor.Comms.Messages
{
    // Paints the console's PICTUREDATA pieces (16 bpp RGB555 rectangles) into one screen image.
    internal class BitmapAssembler
    {
        private const int HeaderSize = 20;

        private int[] _pixels;

        public int ScreenWidth { get; private set; }
        public int ScreenHeight { get; private set; }

        public void ProcessMessage(byte[] data)
        {
            int x = BitConverter.ToInt16(data, 8);
            int y = BitConverter.ToInt16(data, 10);
            int width = BitConverter.ToInt16(data, 12);
            int height = BitConverter.ToInt16(data, 14);
            int screenWidth = BitConverter.ToInt16(data, 16);
            int screenHeight = BitConverter.ToInt16(data, 18);

            if (screenWidth <= 0 || screenHeight <= 0)
                return;

            if (_pixels == null || screenWidth != ScreenWidth || screenHeight != ScreenHeight)
            {
                ScreenWidth = screenWidth;
                ScreenHeight = screenHeight;
                _pixels = new int[screenWidth * screenHeight];
            }

            for (var row = 0; row < height && y + row < screenHeight; row++)
            {
                for (var col = 0; col < width && x + col < screenWidth; col++)
                {
                    var offset = HeaderSize + (row * width + col) * 2;
                    if (offset + 2 > data.Length)
                        return;

                    int pixel = BitConverter.ToUInt16(data, offset);
                    int r = (pixel >> 10) & 0x1F, g = (pixel >> 5) & 0x1F, b = pixel & 0x1F;
                    _pixels[(y + row) * screenWidth + x + col] =
                        ((r << 3 | r >> 2) << 16) | ((g << 3 | g >> 2) << 8) | (b << 3 | b >> 2);
                }
            }
        }

        public string GetFrame()
        {
            if (_pixels == null)
                return null;

            using (var bitmap = new Bitmap(ScreenWidth, ScreenHeight, PixelFormat.Format32bppRgb))
            {
                var bits = bitmap.LockBits(new Rectangle(0, 0, ScreenWidth, ScreenHeight), ImageLockMode.WriteOnly, PixelFormat.Format32bppRgb);
                Marshal.Copy(_pixels, 0, bits.Scan0, _pixels.Length);
                bitmap.UnlockBits(bits);

                using (var stream = new MemoryStream())
                {
                    bitmap.Save(stream, ImageFormat.Jpeg);
                    return "data:image/jpeg;base64," + Convert.ToBase64String(stream.ToArray());
                }
            }
        }
    }
}
