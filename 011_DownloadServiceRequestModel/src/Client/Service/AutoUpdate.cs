/*
 * Tracks the running server version and keeps downloaded version file lists as JSON files in one
 * folder. SaveFilesListLocally writes each non-empty list to a new file, named from the version
 * number and the current date and time. ReadFilesListFromTheSystem reads a named file or, when no
 * name is given, the most recently written .json file. ClearAutoUpdateFiles empties the folder.
 * Errors while reading or converting return null instead of throwing, and a missing folder or
 * file, or an empty file, also gives null.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DownloadService.RequestModel.Client.Helper;
using DownloadService.RequestModel.Models;
using Newtonsoft.Json;

namespace DownloadService.RequestModel.Client.Service
{
    public class AutoUpdate
    {
        #region Properties

        public int CurrentServerVersion
        {
            get;
            set;
        }
    
        /// <summary>
        /// Stored as given; a relative path resolves against the process working directory.
        /// </summary>
        private string _autoUpdateFilesDirectoryName;
        
        #endregion

        public AutoUpdate(int currentServerVersion, string folderName)
        {
            CurrentServerVersion = currentServerVersion;
            _autoUpdateFilesDirectoryName = folderName;
        }

        public bool ShouldUpdateServerToVersion(int version)
        {
            // The comparison is strictly less than, so an equal version is not an update. With
            // current version 5, version 6 gives true and version 5 gives false.
            return CurrentServerVersion < version;
        }

        public string AutoUpdatePath
        {
            get { return _autoUpdateFilesDirectoryName; }
        }

        /// <summary>
        /// Saves the list of versions in the model as JSON to a new file in the auto update folder
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        public bool SaveFilesListLocally(FileListForVersionResponseModel model)
        {
            if (!IsValidModel(model))
            {
                return false;
            }
            string filename = CreateUpdateFolderAndGetFileName();
            // Only the Versions collection is written, not the licence, which matches the sequence
            // of VersionModel that ReadFilesListFromTheSystem converts back.
            string filesListForVersion = JsonConvert.SerializeObject(model.Versions);
            File.WriteAllText(filename, filesListForVersion);
            // Success is judged by the file existing afterwards; a write error throws from
            // WriteAllText instead of returning false.
            return File.Exists(filename);
        }

        public IEnumerable<VersionModel> ReadFilesListFromTheSystem(string filename = "")
        {
            var lines = "";
            // This runs outside the try block, so the name must not be null. The default empty
            // string selects the newest file.
            var fullFileName = GetFullFileNameForReading(filename);
            try
            {
                lines = File.ReadAllText(fullFileName);
                // An empty file is treated as having no list.
                if (lines.Equals(string.Empty))
                {
                    return null;
                }
                return Convertor.ConvertJsonToObject<IEnumerable<VersionModel>>(lines);
            }
            catch (Exception)
            {
                return null;
            }
        }

        private bool IsValidModel(FileListForVersionResponseModel model)
        {
            // An empty list is rejected, so no file with an empty array is ever written.
            if (model == null || model.Versions == null || model.Versions.Count() == 0)
            {
                return false;
            }
            return true;
        }
        
        private string CreateUpdateFolderAndGetFileName()
        {
            if (!Directory.Exists(AutoUpdatePath))
            {
                Directory.CreateDirectory(AutoUpdatePath);
            }
            return CreateNewAutoUpdateListFileName();
        }

        private string CreateNewAutoUpdateListFileName()
        {
            // The server version prefixes a date and time string from Utility, so repeated saves
            // for the same version get different names as the time changes.
            string filename = string.Format("{0}.json", Utility.GetCurrentDateAndTimeAsStringAppendedTo(CurrentServerVersion.ToString()));
            return BuildFullPath(filename);
        }

        public void ClearAutoUpdateFiles()
        {
            if (!Directory.Exists(AutoUpdatePath))
            {
                return;
            }
            DirectoryInfo dir = new DirectoryInfo(AutoUpdatePath);
            // Every file in the folder is deleted, whatever its extension. Subfolders are left in
            // place.
            foreach (FileInfo fi in dir.GetFiles())
            {
                fi.Delete();
            }
        }

        private string BuildFullPath(string filename)
        {
            // Joined with a forward slash, which Windows file APIs also accept.
            return string.Format("{0}/{1}", AutoUpdatePath, filename);
        }

        private string GetFullFileNameForReading(string filename)
        {
            if (filename.Equals(string.Empty))
            {
                return BuildFullPath(GetLatestUpdateFileName());
            }
            return BuildFullPath(filename);
        }

        private string GetLatestUpdateFileName()
        {
            if (!Directory.Exists(AutoUpdatePath))
            {
                return string.Empty;
            }
            DirectoryInfo dir = new DirectoryInfo(AutoUpdatePath);
            // Files are ordered newest first by last write time, and the first .json file wins.
            // The extension check ignores case.
            foreach (FileInfo fi in dir.GetFiles().OrderByDescending(f => f.LastWriteTimeUtc))
            {
                if (fi.Extension.ToLower().Equals(".json"))
                {
                    return fi.Name;
                }
            }
            return string.Empty;
        }
    }
}
