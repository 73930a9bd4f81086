using System;
using System.Drawing;

namespace TaltetraUtils
{
    public static class LayoutUtils
    {
        /// <summary>Holds an image loaded for a layout and frees it when disposed.</summary>
        public sealed class UnloadBitmap : IDisposable
        {
            public Image Image { get; private set; }

            public UnloadBitmap(Image img) { Image = img; }

            public static implicit operator UnloadBitmap(Image img) { return new UnloadBitmap(img); }

            public void Dispose()
            {
                if (Image != null) Image.Dispose();
                Image = null;
            }
        }
    }
}
