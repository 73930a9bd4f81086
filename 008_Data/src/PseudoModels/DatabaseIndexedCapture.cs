/*
 * Extends the Models capture with a DatabaseId value, which is set alongside a copy of an existing
 * capture's fields.
 */
using Data.Models;

namespace Data.PseudoModels
{
    public class DatabaseIndexedCapture : Models.Capture
    {
        public long DatabaseId { get; set; }

        /// <summary>
        /// Builds a new object and assigns each listed property from capture, so reference-type
        /// values are shared with the source rather than cloned. Only the listed properties carry
        /// over; any other property stays at its default. A null capture throws as soon as its
        /// first property is read.
        /// </summary>
        public static DatabaseIndexedCapture FromCapture(Models.Capture capture, long databaseId)
        {
            return new DatabaseIndexedCapture
            {
                DatabaseId = databaseId,
                Id = capture.Id,
                Trigger = capture.Trigger,
                User = capture.User,
                CommonId = capture.CommonId,
                DateOfRecord = capture.DateOfRecord,
                Definition = capture.Definition,
                Notes = capture.Notes,
                Hostname = capture.Hostname,
                PolicyName = capture.PolicyName,
                Reason = capture.Reason,
                ScreenshotHash = capture.ScreenshotHash,
                ScreenshotLocation = capture.ScreenshotLocation,
                Severity = capture.Severity,
                VideoLocation = capture.VideoLocation,
                ViolationStatus = capture.ViolationStatus,
                ViolationType = capture.ViolationType
            };
        }
    }
}
