/*
 * Treats WebRTC as enabled only when Data/enablewebrtc.config exists under the base directory and
 * every CEF file is present, checking the disk on each read.
 */
using System.IO;

namespace EduPro.Client.WebRtc
{
    public class WebRtcToggle
    {
        public static string FeatureTogglePath
        {
            get { return Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Data/enablewebrtc.config"); }
        }

        private static readonly CefSharpDependencies CefDependencies = new CefSharpDependencies();

        public static bool IsWebRtcEnabled
        {
            get { return File.Exists(FeatureTogglePath) && CefDependencies.AllCefFilesExist(); }
        }

        public static void EnableFeatureToggle()
        {
            // The marker is rewritten on each call while CEF files are missing; the Data folder
            // must already exist for the write to succeed.
            if (!IsWebRtcEnabled)
            {
                File.WriteAllText(FeatureTogglePath, "feature-toggle");
            }
        }
    }
}
