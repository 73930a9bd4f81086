using System.IO;
using ApplicationDataDLL;
using FenviRen;

namespace Server.Services
{
    public class CaptureScreenshotRetrieverService : ICaptureScreenshotRetrieverService
    {
        private const string Images = "Images";
        private IApplicationData Data { get; }
        private IFileLoader File { get; }

        public CaptureScreenshotRetrieverService(IApplicationData data, IFileLoader file)
        {
            Data = data;
            File = file;
        }

        public Stream GetScreenshot(string screenshot)
        {
            var screenshotFilePath = Path.Combine(Data.TaltetraSettings.LogFileLocation, Images + "\\" + screenshot);
            return File.Open(screenshotFilePath);
        }
    }
}
