/*
 * Holds one axis of a pointer position, with the browser and remote view sizes used to rescale it.
 */
namespace EduPro.Client.RemoteControl
{
    public class MouseDimension
    {
        public double PointerPosition;
        public double BrowserViewSize;
        public double RemoteViewSize;
    }
}
