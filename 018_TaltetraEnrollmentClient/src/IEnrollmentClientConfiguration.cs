namespace Taltetra.Enrollment.Client
{
    /// <summary>
    /// Defines configurations used to communicate with the Enrollment Service.
    /// </summary>
    public interface IEnrollmentClientConfiguration
    {
        /// <summary>
        /// Gets the enrollment service URL.
        /// </summary>
        string EnrollmentUri { get; }

        /// <summary>
        /// Gets the shared secret required to interact with the service
        /// </summary>
        string SharedSecret { get; }
    }
}
