/*
 * Enumerates the capture attributes that can be referred to individually, from Hostname to
 * PolicyName.
 */
namespace SharedDataModels
{
    public enum CaptureField
    {
        Hostname,
        User,
        ViolationType,
        Severity,
        ViolationStatus,
        Trigger,
        PolicyName,
    }
}
