/*
 * Opens a screenshot file by name from the Images subfolder of the configured log file location.
 * It first resolves both paths to absolute form and refuses any name that would land outside that
 * folder.
 */
using System;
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
            var imagesFolder = Path.GetFullPath(Path.Combine(Data.TaltetraSettings.LogFileLocation, Images));
            var screenshotFilePath = Path.GetFullPath(Path.Combine(imagesFolder, screenshot));
            // The trailing separator means only a true child path passes, compared ignoring case:
            // a name such as ..\x.png resolves above the folder and is rejected, and so is the
            // folder itself.
            if (!screenshotFilePath.StartsWith(imagesFolder + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
                throw new UnauthorizedAccessException("Screenshot is outside the images folder: " + screenshot);
            return File.Open(screenshotFilePath);
        }
    }
}
