using System;
using System.Linq;
using ApplicationDataDLL;
using Server;
using Server.Models;

namespace CyviVik
{
    /// <summary>The workstations that hold one of the licence's seats: the connected students, at most as many as the licence allows.</summary>
    public class ClientLicensing : IClientLicensing
    {
        private readonly Func<clsLicence2> _licence;
        private readonly Clients _clients;

        public ClientLicensing(Func<clsLicence2> licence, Clients clients)
        {
            _licence = licence;
            _clients = clients;
        }

        public int LicensedWorkstationCount()
        {
            return Math.Min(_clients.ClientList.Count(c => c.TypeOfClient == ClientType.Student), _licence().MaxWorkstations);
        }
    }
}
