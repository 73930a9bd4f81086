using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace DataAccessLayer.Backup
{
    internal static class DataCompressorHelpers
    {
        /// <summary>
        /// Used to validate the input for compressing a single file
        /// </summary>
        public static CompressionResult ValidateInput(string sourcePath, string targetPath)
        {
            if (!File.Exists(sourcePath))
            {
                return CompressionResult.FileNotFound;
            }

            if (File.Exists(targetPath))
            {
                return CompressionResult.TargetAlreadyExists;
            }
            var fInfo = new FileInfo(sourcePath);
            var driveInfo = new DriveInfo(Path.GetPathRoot(targetPath));
            if ((driveInfo.AvailableFreeSpace - 10240) < fInfo.Length)
            {
                return CompressionResult.NoSpaceAtTarget;
            }
            return CompressionResult.ValidationComplete;
        }

        public static CompressionResult ValidateInput(string targetZipPath, IEnumerable<string> targetContentPaths)
        {
            // Check the target path to make sure there is not already something there
            if(File.Exists(targetZipPath))
            {
                return CompressionResult.TargetAlreadyExists;
            }

            // If the list of input is blank, there is nothing to do
            if (targetContentPaths.Count() == 0)
            {
                return CompressionResult.Complete;
            }

            // Add up the space needed to store the inputted content
            long totalSize = 0;
            foreach(var path in targetContentPaths)
            {
                var fInfo = new FileInfo(path);
                totalSize += fInfo.Length;
            }

            // Check the target drive to make sure there is space to copy the final content
            var driveInfo = new DriveInfo(Path.GetPathRoot(targetZipPath));
            if ((driveInfo.AvailableFreeSpace - 10240) < totalSize)
            {
                return CompressionResult.NoSpaceAtTarget;
            }
            return CompressionResult.ValidationComplete;

        }
    }
}
