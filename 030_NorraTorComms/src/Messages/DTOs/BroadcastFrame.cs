/*
 * Carries one screen frame to the client as an image string with its size and the screen size. The
 * origin is always 0,0, so each frame is placed at the screen's top-left corner.
 */
namespace NorraTor.Comms.Messages.DTOs
{
    internal class BroadcastFrame
    {
        public string ImageData { get; }
        public int OriginX { get; }
        public int OriginY { get; }
        public int Width { get; }
        public int Height { get; }
        public int ScreenWidth { get; }
        public int ScreenHeight { get; }

        public BroadcastFrame(string imageDate, int width, int height, int screenWidth, int screenHeight)
        {
            ImageData = imageDate;
            Width = width;
            Height = height;
            ScreenWidth = screenWidth;
            ScreenHeight = screenHeight;
            OriginX = 0;
            OriginY = 0;
        }
    }
}
