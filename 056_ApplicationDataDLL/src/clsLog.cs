using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using Definitions;

namespace ApplicationDataDLL
{
    /// <summary>The log type a record has before it is read, or when its type is not known.</summary>
    public enum LogTypes
    {
        iUnknown = -1,
    }

    /// <summary>
    /// One activity record from a client (application, window, website, print, delete or violation
    /// log). Its text form is a list of Name=Value fields separated by character 1; a violation may
    /// carry its screenshot as base64 in the ViolationScreenShot field, which is written to the
    /// image folder when the record is read.
    /// </summary>
    public class clsLog
    {
        private const char FieldSeparator = '\u0001';

        /// <summary>The fields the text form carries, in this order.</summary>
        private static readonly string[] FieldNames =
        {
            nameof(LogType), nameof(ComputerName), nameof(DateTimeStamp), nameof(OpenedClosed), nameof(PathNameOfExe),
            nameof(DeletedFileName), nameof(WindowCaption), nameof(WebsiteURL), nameof(DocumentTitle), nameof(PrinterName),
            nameof(PrintoutColour), nameof(PrintoutCopies), nameof(PrintoutPages), nameof(ViolationType), nameof(ViolationReason),
            nameof(ViolationScreenShotlocation), nameof(ViolationScreenShotMD5), nameof(ViolationRecordingLocation),
            nameof(ViolationSeverityLevel), nameof(ViolationNotes), nameof(ViolationStatus), nameof(ViolationTrigger),
            nameof(ViolationPolicyName), nameof(BlockItemDescription), nameof(ViolationAlertConsoles), nameof(ViolationEmailAlert),
        };

        private const string ScreenshotField = "ViolationScreenShot";

        public LogType LogType { get; set; } = (LogType)LogTypes.iUnknown;
        public string ComputerName { get; set; } = "";
        public string DateTimeStamp { get; set; } = "";
        public string OpenedClosed { get; set; } = "";
        public string PathNameOfExe { get; set; } = "";
        public string DeletedFileName { get; set; } = "";
        public string WindowCaption { get; set; } = "";
        public string WebsiteURL { get; set; } = "";
        public string DocumentTitle { get; set; } = "";
        public string PrinterName { get; set; } = "";
        public string PrintoutColour { get; set; } = "";
        public int PrintoutCopies { get; set; }
        public int PrintoutPages { get; set; }
        public int ViolationType { get; set; }
        public string ViolationReason { get; set; } = "";
        public string ViolationScreenShotlocation { get; set; } = "";
        public string ViolationScreenShotMD5 { get; set; } = "";
        public string ViolationRecordingLocation { get; set; } = "";
        public int ViolationSeverityLevel { get; set; }
        public string ViolationNotes { get; set; } = "";
        public int ViolationStatus { get; set; }
        public string ViolationTrigger { get; set; } = "";
        public string ViolationPolicyName { get; set; } = "";
        public string BlockItemDescription { get; set; } = "";
        public bool ViolationAlertConsoles { get; set; }
        public string ViolationEmailAlert { get; set; } = "";

        /// <summary>Set for records a client kept while it could not reach the server.</summary>
        public string OfflineUsername { get; set; } = "";
        public string OfflineLogDate { get; set; } = "";

        public clsLog()
        {
        }

        /// <summary>Reads a record from its text form.</summary>
        /// <param name="imageLocation">Folder the record's screenshot is written to.</param>
        /// <param name="offlineUsernameActive">Whether the record was kept offline; its date is then offlineLogDate.</param>
        /// <param name="filenameGenerator">Names the screenshot file.</param>
        public clsLog(string rawLog, string imageLocation, bool offlineUsernameActive, string offlineLogDate,
            ScreenshotFilenameGenerator filenameGenerator)
        {
            string screenshot = null;
            foreach (var field in (rawLog ?? "").Split(FieldSeparator))
            {
                var separator = field.IndexOf('=');
                if (separator <= 0)
                    continue;
                var name = field.Substring(0, separator);
                var value = field.Substring(separator + 1);
                if (name == ScreenshotField)
                    screenshot = value;
                else if (FieldNames.Contains(name))
                    SetField(name, value);
            }

            if (offlineUsernameActive)
                OfflineLogDate = offlineLogDate ?? "";

            if (!string.IsNullOrEmpty(screenshot) && imageLocation != null && filenameGenerator != null)
                SaveScreenshot(Convert.FromBase64String(screenshot), imageLocation, filenameGenerator);
        }

        /// <summary>The record in its text form (without a screenshot, which is kept as a file).</summary>
        public string GetLogAsStringNonSerialised()
        {
            return string.Join(FieldSeparator.ToString(), FieldNames.Select(name => name + "=" + GetField(name)));
        }

        private void SaveScreenshot(byte[] image, string imageLocation, ScreenshotFilenameGenerator filenameGenerator)
        {
            Directory.CreateDirectory(imageLocation);
            var fileName = filenameGenerator.NewFilename();
            File.WriteAllBytes(Path.Combine(imageLocation, fileName), image);
            ViolationScreenShotlocation = fileName;
            using (var md5 = MD5.Create())
                ViolationScreenShotMD5 = BitConverter.ToString(md5.ComputeHash(image)).Replace("-", "");
        }

        private string GetField(string name)
        {
            var value = GetType().GetProperty(name).GetValue(this);
            return value is Enum ? ((int)value).ToString(CultureInfo.InvariantCulture) : Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        private void SetField(string name, string value)
        {
            var property = GetType().GetProperty(name);
            var type = property.PropertyType;
            object converted;
            if (type.IsEnum)
                converted = Enum.ToObject(type, int.Parse(value, CultureInfo.InvariantCulture));
            else if (type == typeof(string))
                converted = value;
            else
                converted = Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
            property.SetValue(this, converted);
        }
    }

    /// <summary>Names the files that violation screenshots are kept in.</summary>
    public class ScreenshotFilenameGenerator
    {
        public string NewFilename()
        {
            return DateTime.Now.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture) + "_" + Guid.NewGuid().ToString("N") + ".jpg";
        }
    }

    /// <summary>Screenshots as they travel in messages: base64 text of the image file.</summary>
    public static class clsScreenshot
    {
        public static Image Base64StringToScreenshot(string base64)
        {
            using (var stream = new MemoryStream(Convert.FromBase64String(base64)))
            using (var image = Image.FromStream(stream))
                return new Bitmap(image);
        }
    }
}
