using System.IO;
using ApplicationDataDLL;
using FenviRen;

namespace Server.Services
{
    public interface ICaptureScreenshotRetrieverService
    {
        Stream GetScreenshot(string screenshot);
    }
}
