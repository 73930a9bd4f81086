namespace Definitions
{
    // Members and values as SharedDataModels' capture enums, which share the ViolationLogs columns.
    public enum CaptureSeverity
    {
        Minor,
        Moderate,
        Severe,
    }

    public enum CaptureStatus
    {
        Unclassified,
        RequiresAttention,
        UnderInvestigation,
        Escalated,
        ResolvedAsFalsePositive,
        Resolved,
    }

    public enum CaptureType
    {
        Website,
        WrittenWord,
        Application,
        WindowCaption,
        WebsiteContent,
        WhiteList,
        EmailContent,
    }

    public enum SeverityLevel
    {
        Minor,
        Moderate,
        Severe,
        Red = Severe,
    }

    public enum TermType
    {
        Hashed,
        Encrypted,
        Inclusion = Hashed,
    }
}
