using System.Threading;
using System.Threading.Tasks;

using Taltetra.Enrollment.Models;

using LanguageExt;

namespace Taltetra.Enrollment.Client
{
    /// <summary>
    /// Defines a client for interacting with the enrollment service.
    /// </summary>
    public interface IEnrollmentClient
    {
        /// <summary>
        /// Retrieves the <see cref="DeviceEnrollmentModel"/> for the specified device id.
        /// </summary>
        /// <param name="deviceId">The unique ID of the device to retrieve enrollment for.</param>
        /// <param name="orgKey">The organisation key associated to the device.</param>
        /// <param name="cancellation">A cancellation token that can be used to cancel any long running request.</param>
        /// <returns>
        /// An <see cref="DeviceEnrollmentModel"/> instance containing the devices current configuration; 
        /// otherwise <see cref="Option{T}.None"/> if the service request failed.
        /// </returns>
        Task<Option<DeviceEnrollmentModel>> GetDeviceEnrollment(string deviceId, string orgKey, CancellationToken cancellation = default);
        
        /// <summary>
        /// Retrieves the <see cref="DeviceEnrollmentModel"/> for the specified device id asynchronously.
        /// </summary>
        /// <param name="deviceId">The unique ID of the device to retrieve enrollment for.</param>
        /// <param name="orgKey">The organisation key associated to the device.</param>
        /// <param name="cancellation">A cancellation token that can be used to cancel any long running request.</param>
        /// <returns>
        /// An <see cref="DeviceEnrollmentModel"/> instance containing the devices current configuration; 
        /// otherwise <see cref="Option{T}.None"/> if the service request failed.
        /// </returns>
        OptionAsync<DeviceEnrollmentModel> GetDeviceEnrollmentAsync(string deviceId, string orgKey, CancellationToken cancellation = default);

        /// <summary>
        /// Refreshes the <see cref="DeviceEnrollmentModel"/> for the specified device id.
        /// </summary>
        /// <param name="deviceId">The unique ID of the device to refresh enrollment for.</param>
        /// <param name="orgKey">The organisation key associated to the device.</param>
        /// <param name="cancellation">A cancellation token that can be used to cancel any long running request.</param>
        /// <returns>
        /// An <see cref="DeviceEnrollmentModel"/> instance containing the devices current configuration; 
        /// otherwise <see cref="Option{T}.None"/> if the service request failed.
        /// </returns>
        Task<Option<DeviceEnrollmentModel>> RefreshDeviceEnrollment(string deviceId, string orgKey, CancellationToken cancellation = default);
    }
}
