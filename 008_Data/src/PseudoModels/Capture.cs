/*
 * Holds one capture record: host, user, type, severity, status and notes; optional screenshot and
 * recording numbers with their locations; and term, policy and definition text, keyed by Id and
 * CommonId. It can be built whole through the long constructor, or built empty and filled in
 * property by property.
 */
using System;
using Data.Models;
using Definitions;

namespace Data.PseudoModels
{
    public class Capture : IEntity, ICommonIdEntity
    {
        /// <summary>
        /// Assigns each argument to its matching property, in order and with no checks. Null
        /// strings and null screenshot or recording values are kept as given.
        /// </summary>
        public Capture(
            long id,
            string host,
            string user,
            CaptureType type,
            long? screenshot,
            long? recording,
            string screenshotLocation,
            string recordingLocation,
            CaptureSeverity severity,
            string notes,
            CaptureStatus status,
            string term,
            string policy,
            string definition,
            long commonId,
            DateTime time)
        {
            Id = id;
            Host = host;
            User = user;
            Type = type;
            Screenshot = screenshot;
            Recording = recording;
            ScreenshotLocation = screenshotLocation;
            RecordingLocation = recordingLocation;
            Severity = severity;
            Notes = notes;
            Status = status;
            Term = term;
            Policy = policy;
            Definition = definition;
            CommonId = commonId;
            Time = time;
        }

        /// <summary>
        /// Leaves every property at its default so a caller or mapper can set them afterward: null
        /// for strings and nullable numbers, zero for numbers, the zero enum value, and
        /// DateTime.MinValue.
        /// </summary>
        public Capture()
        {
        }

        public long Id { get; set; }
        public string Host { get; set; }
        public string User { get; set; }
        public CaptureType Type { get; set; }
        /// <summary>
        /// Screenshot and Recording are nullable, unlike the other numbers, so a capture can hold
        /// no value for either.
        /// </summary>
        public long? Screenshot { get; set; }
        public long? Recording { get; set; }
        public string ScreenshotLocation { get; set; }
        public string RecordingLocation { get; set; }
        public CaptureSeverity Severity { get; set; }
        public string Notes { get; set; }
        public CaptureStatus Status { get; set; }
        public string Term { get; set; }
        public string Policy { get; set; }
        public string Definition { get; set; }
        public long CommonId { get; set; }
        public DateTime Time { get; set; }
    }
}
