/*
 * Deletes old data under a server install tree: dated subfolders of the image, computer log and
 * scheduled report directories, and recording files whose names end in a date stamp. All paths
 * derive from ServerPath and LogsPath, which the constructor sets. The cutoff is now minus
 * RetentionPeriod. With the default of zero every delete method returns at once, so
 * RetentionPeriod must be set before PerformDeletion or any single delete method removes anything.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using log4net;

namespace Utilities
{
    public class ExpiredFileDeletor
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private const string TaltetraServerBasePath = @"C:\Program Files (x86)\Taltetra Solutions Ltd\Taltetra Server\";

        public string ServerPath { get; set; }
        public string LogsPath { get; set; }

        public string ImagesPath => Path.Combine(LogsPath, "Images");
        public string ComputerLogPath => Path.Combine(LogsPath, "ComputerLoggingV2");
        public string ReportsPath => Path.Combine(ServerPath, "ScheduledReports");
        public string RecordingsPath => Path.Combine(ServerPath, "Recordings", "PUBLIC");

        /// <summary>
        /// This is recomputed from local time on each access, so the cutoff can move during a long
        /// run.
        /// </summary>
        private DateTime ExpiryDate => DateTime.Now - RetentionPeriod;

        public TimeSpan RetentionPeriod { get; set; } = TimeSpan.FromDays(0);

        public ExpiredFileDeletor(string serverPath = TaltetraServerBasePath)
        {
            ServerPath = serverPath;
            // LogsPath is fixed here, so changing ServerPath later does not move the image or log
            // folders.
            LogsPath = Path.Combine(ServerPath, "Data", "Logs");
        }

        public void PerformDeletion()
        {
            DeleteExpiredImageFolders();
            DeleteExpiredComputerLogs();
            DeleteExpiredReports();
            DeleteExpiredVideos();
        }

        public void DeleteExpiredImageFolders()
        {
            DeleteExpiredDatedFoldersInDirectory(ImagesPath);
        }

        public void DeleteExpiredComputerLogs()
        {
            DeleteExpiredDatedFoldersInDirectory(ComputerLogPath);
        }

        public void DeleteExpiredReports()
        {
            DeleteExpiredDatedFoldersInDirectory(ReportsPath);
        }

        public void DeleteExpiredVideos()
        {
            // Exceptions from listing or deleting recordings are not caught here and reach the
            // caller, so they also stop PerformDeletion.
            if (ExpiredFileDeletionDisabled())
                return;
            if (!Directory.Exists(RecordingsPath))
                return;

            foreach (var video in Directory.GetFiles(RecordingsPath))
                DeleteVideoIfExpired(video);
        }

        /// <summary>
        /// A missing directory makes GetDirectories throw, and this is logged as a warning. A
        /// failed delete also ends the loop, so the remaining folders in that directory are not
        /// checked.
        /// </summary>
        private void DeleteExpiredDatedFoldersInDirectory(string path)
        {
            if (ExpiredFileDeletionDisabled())
                return;
            try
            {
                foreach (var folder in Directory.GetDirectories(path))
                    DeleteDatedFolderIfExpired(folder);
            }
            catch (Exception ex)
            {
                Log.WarnFormat("Exception deleting expired files from {0} - {1}", path, ex);
            }
        }

        private void DeleteDatedFolderIfExpired(string folder)
        {
            if (DatedFolderIsExpired(folder))
                Directory.Delete(folder, true);
        }

        private bool ExpiredFileDeletionDisabled()
        {
            return RetentionPeriod == TimeSpan.Zero;
        }

        private bool DatedFolderIsExpired(string path)
        {
            String expiry = string.Format("{0:yyyy-MM-dd}", ExpiryDate);
            // Folder names are compared as text with the cutoff formatted as yyyy-MM-dd. A folder
            // named one day before the cutoff sorts lower and is deleted, while one named for the
            // cutoff day is kept. Names starting with letters sort after digits and are kept.
            return string.CompareOrdinal(Path.GetFileName(path), expiry) < 0;
        }

        private void DeleteVideoIfExpired(string video)
        {
            if (VideoFileIsExpired(video))
                File.Delete(video);
        }

        private bool VideoFileIsExpired(string video)
        {
            var videoRecordedOn     = RecordingDateForVideo(video);
            var expiredRecordingsOn = string.Format("{0:yyyyMMdd}", ExpiryDate);

            // The comparison is ordinal against yyyyMMdd, so a stamp earlier than the cutoff day
            // sorts lower and the file is deleted.
            return string.CompareOrdinal(videoRecordedOn, expiredRecordingsOn) < 0;
        }

        private static string RecordingDateForVideo(string video)
        {
            // Takes the text after the last '+' up to the next '.', so a name like cam+XYZ.mp4
            // yields XYZ.
            return video.Split('+').Last().Split('.').First();
        }
    }
}
