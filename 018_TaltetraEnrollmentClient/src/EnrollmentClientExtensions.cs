using System;
using System.Net.Http;

using Microsoft.Extensions.DependencyInjection;

namespace Taltetra.Enrollment.Client
{
    public static class EnrollmentClientExtensions
    {
        /// <summary>
        /// Configures the <see cref="IEnrollmentClient"/> on the specified <paramref name="services"/> instance.
        /// </summary>
        /// <param name="services">The service collection on which the enrollment client is to be registered.</param>
        /// <param name="options">Optional configuration action for each HTTPClient instance within the HTTPClientFactory.</param>
        /// <param name="builder">Optional action to allow additional HTTPClient services to be registered and configured.</param>
        /// <returns>The modified <paramref name="services"/> enabling method chaining.</returns>
        public static IServiceCollection ConfigureEnrollmentClient(this IServiceCollection services, 
                                                                   Action<HttpClient> options = null,
                                                                   Action<IHttpClientBuilder> builder = null)
        {
            services.AddTransient<IEnrollmentClient, EnrollmentClient>();
            services.AddTransient<IEnrollmentClientConfiguration, EnrollmentClientConfiguration>();

            var httpClientBuilder = services.AddHttpClient(Constants.HttpClientName, options ?? (client => { }));

            builder?.Invoke(httpClientBuilder);

            return services;
        }
    }
}
