namespace Definitions
{
    // Unclassified and Escalated hold the CaptureStatus values of the same ViolationStatus column.
    public enum LogViewerViolationStatus
    {
        All = -1,
        Unclassified = 0,
        Pending = 1,
        Escalated = 3,
        Allowed = 4,
        Denied = 5,
    }

    public enum LogViewerReportType
    {
        TopWebsites,
        TopApplications,
        TopWindowCaptions,
        TopLoggedOnComputers,
        TopViolatingUsers,
        TopViolatingComputers,
        ViolationCountByPhrase,
        ViolationCountByViolationType,
        ViolationCountByComputer,
        ViolationCountBySeverity,
        ViolationCountByStatus,
        ViolationCountByUser,
        TopEscalatedViolations,
        UnclassifiedViolations,
        EscalatedViolations,
        DeniedViolations,
        PendingViolations,
        AllViolations,
        AllowedViolations,
    }

    public enum LogViewerSearchType
    {
    }

    public enum LogType
    {
        ApplicationLog,
        WindowLog,
        WebsiteLog,
        ViolationLog,
        PrintLog,
        DeleteLog,
        VIOLATIONS = ViolationLog,
        Capture = ViolationLog,
    }

    public enum Browser_Type
    {
        Default, InternetExplorer, Firefox,
    }
}
