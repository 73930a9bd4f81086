/*
 * Holds the requested thumbnail width and height; ToString gives, for example, "(500w * 312h)".
 */
namespace EduPro.Client.RemoteControl
{
    public class ScreenshotSize
    {
        public int Width { get; set; }
        public int Height { get; set; }

        public override string ToString()
        {
            return $"({Width}w * {Height}h)";
        }
    }
}
