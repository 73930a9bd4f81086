/*
 * Reads a device's history log over an inclusive date range. It looks for one file per day under
 * basePath/yyyy-MM-dd/ named after the device's computer name. The file-exists check and the line
 * reader are injected, so lookups need no real disk.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using ApplicationDataDLL;
namespace Server.Services.Stats.DeviceHistory
{
    public class DeviceHistoryStore : IDeviceHistoryStore
    {
        private readonly string _basePath;
        private readonly IClients _provider;
        private readonly Func<string, bool> _fileExists;
        private readonly Func<string, string[]> _readAllLines;

        public DeviceHistoryStore(string basePath, IClients clientsProvider, Func<string, bool> fileExists, Func<string, string[]> readAllLines)
        {
            _basePath = basePath;
            _provider = clientsProvider;
            _fileExists = fileExists;
            _readAllLines = readAllLines;
        }

        public IEnumerable<DeviceHistoryLog> Read(int deviceId, DateTime startDate, DateTime endDate)
        {
            var client = _provider.GetClientById(deviceId);
            var hostname = client.ComputerName;
            // The resolver is chosen once per call. macOS devices may log under a ".local"
            // hostname, so both names are tried.
            var f = client.OperatingSystem == OperatingSystemType.macOS ? MacFilePathOrDefault(hostname) : FilePathOrDefault(hostname);

            // Days with no file are skipped, and lines the parser rejects come back null and are
            // dropped. ToList reads every file before returning.
            return DateRange(startDate, endDate)
                .Select(date => date.ToString("yyyy-MM-dd"))
                .Select(f)
                .Where(filePath => !string.IsNullOrEmpty(filePath))
                .SelectMany(filePath => _readAllLines(filePath))
                .Select(DeviceHistoryLog.BuildDeviceHistoryLogOrDefault)
                .Where(dh => dh != null)
                .ToList();
        }

        private Func<string, string> MacFilePathOrDefault(string computerName)
        {
            return directoryName =>
            {
                // Check for both {computerName}.local.txt and {computerName}.txt
                var filePath1 = LogFilePath(directoryName, $"{computerName}.local.txt");

                if (_fileExists(filePath1))
                    return filePath1;

                var filePath2 = LogFilePath(directoryName, $"{computerName}.txt");

                return _fileExists(filePath2) ? filePath2 : null;
            };
        }

        private Func<string, string> FilePathOrDefault(string computerName)
        {
            return directoryName =>
            {
                var filePath = LogFilePath(directoryName, $"{computerName}.txt");

                return _fileExists(filePath) ? filePath : null;
            };
        }

        private string LogFilePath(string directoryName, string filename)
        {
            return Path.Combine(_basePath, directoryName, filename);
        }

        private static IEnumerable<DateTime> DateRange(DateTime startDate, DateTime endDate)
        {
            // Only the calendar dates count. A start late on one day and an end early two days
            // later gives Days 2, so three dates. An end one day before the start gives an empty
            // range, and an earlier end makes Range throw.
            return Enumerable.Range(0, (endDate.Date - startDate.Date).Days + 1).Select(d => startDate.Date.AddDays(d));
        }
    }
}
