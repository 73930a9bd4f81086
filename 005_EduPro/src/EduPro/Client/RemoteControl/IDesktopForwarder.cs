/*
 * Forwards one PictureData for a connection id, together with a scale factor given as a double.
 */
namespace EduPro.Client.RemoteControl
{
    public interface IDesktopForwarder
    {
        void ForwardDesktop(PictureData message, string connectionId, double scale);
    }
}
