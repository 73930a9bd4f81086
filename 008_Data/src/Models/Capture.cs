/*
 * Defines the database form of a capture. CaptureContent carries the descriptive fields, and
 * Capture adds the row Id, the stored screenshot and video locations, a screenshot hash and a
 * CommonId.
 */
using System;
using log4net;
using Definitions;

namespace Data.Models
{
    public class Capture : CaptureContent, IEntity
    {
        public long Id { get; set; }
        
        /// <summary>
        /// When this is null or empty, CaptureService sets the mapped Screenshot to null.
        /// </summary>
        public string ScreenshotLocation { get; set; }
        
        /// <summary>
        /// When this is null or empty, CaptureService sets the mapped Recording to null.
        /// </summary>
        public string VideoLocation { get; set; }

        public string ScreenshotHash { get; set; }

        public long CommonId { get; set; }
    }

    public class CaptureContent
    {
        public DateTime DateOfRecord { get; set; }

        public string Hostname { get; set; }

        public string User { get; set; }

        public CaptureType ViolationType { get; set; }

        public string Reason { get; set; }

        public CaptureSeverity Severity { get; set; }

        public string Notes { get; set; }

        public CaptureStatus ViolationStatus { get; set; }

        public string Trigger { get; set; }

        public string PolicyName { get; set; }

        public string Definition { get; set; }
    }
}
