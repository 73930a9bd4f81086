/*
 * Small helpers for time-stamped names, for taking the last segment of a slash-separated blob
 * name, and for reading the licence server URL from appSettings.
 */
using System.Configuration;
using System;

namespace DownloadService.RequestModel.Client.Helper
{
    public static class Utility
    {
        public static string GetCurrentDateAndTimeAsString(string format = @"hh_mm_ss_tt")
        {
            return DateTime.Now.ToString(format);
        }

        public static string GetCurrentDateAndTimeAsStringAppendedTo(string text)
        {
            // Uses local time in 12-hour form with AM/PM, so "log" becomes e.g. "log_03_07_09_PM";
            // the same name recurs each day.
            return string.Format("{0}_{1}", text, GetCurrentDateAndTimeAsString());
        }

        public static string GetFileNameFromSourceBlobName(string sourceBlob)
        {
            // "a/b/c.zip" gives "c.zip"; a trailing '/' gives an empty string and a name without
            // '/' is returned whole.
            string[] split = sourceBlob.Split('/');
            return split[split.Length - 1];
        }

        public static string GetLicenceServerUrl()
        {
            // Returns null when the key is absent.
            return ConfigurationManager.AppSettings[@"LicencingServiceWebAPIURL"];
        }
    }
}
