/*
 * Serves one authorised GET endpoint that reports workstation licensing. It returns the licence's
 * maximum workstations, the number of clients connected now, and the number of licensed
 * workstations. All three values are read on every request from the application data, the client
 * list and the licensing service.
 */
using ApplicationDataDLL;
using ConnectionServiceClient;
using Server.Models;
using Server.Services;
using SharedDataModels;
using ApiResponse = SharedDataModels.ApiResponse;
// ReSharper disable InconsistentNaming

namespace Server.Controllers.Stats
{
    public class LicenseStatsController
    {
        #region Application Data
        private IApplicationData ApplicationData { get; }
        #endregion

        #region Clients
        private IClients Clients { get; }
        #endregion

        #region Licensing
        private IClientLicensing Licensing { get; }
        #endregion

        #region constructors
        public LicenseStatsController(IApplicationData applicationData, IClients clients, IClientLicensing licensing)
        {
            ApplicationData = applicationData;
            Clients = clients;
            Licensing = licensing;
        }
        #endregion


        #region Request Methods
        /// <summary>
        /// Only authorisation is required here, with no feature permission listed, so any
        /// authorised caller can read these figures.
        /// </summary>
        [ConnectionServiceGet("stats/active-clients", RequiresAuthorization = true)]
        public ApiResponse WorkstationStats() =>
            ApiResponse.Successful(
                new WorkstationLicenseStats
                {
                    MaxLicenses = ApplicationData.Licence.MaxWorkstations, 
                    Connected = Clients.GetConnectedClientsCount(), 
                    LicensesInUse = Licensing.LicensedWorkstationCount()
                },
                "Success");
        #endregion
    }
}
