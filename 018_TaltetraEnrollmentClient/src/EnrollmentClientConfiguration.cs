using Microsoft.Extensions.Configuration;

namespace Taltetra.Enrollment.Client
{
    /// <summary>
    /// Defines configurations used to communicate with the Enrollment Service.
    /// </summary>
    public class EnrollmentClientConfiguration : IEnrollmentClientConfiguration
    {
        private readonly IConfiguration _configuration;

        /// <summary>
        /// Initializes a new <see cref="EnrollmentClientConfiguration"/> instance.
        /// </summary>
        /// <param name="configuration">An <see cref="IConfiguration"/> instance containing configuration values.</param>
        public EnrollmentClientConfiguration(IConfiguration configuration)
        {
            _configuration = configuration;
        }

        /// <inheritdoc />
        public string EnrollmentUri => _configuration["Enrollment:Url"];

        /// <inheritdoc />
        public string SharedSecret => _configuration["State:SharedSecret"];
    }
}
