/*
 * Holds the license key passed in at construction and returns it unchanged from LicenseKey.
 */
using System;

namespace Server.Services
{
    public class ServerDetailsService : IServerDetailsService
    {
        private readonly string _licenseKey;

        public ServerDetailsService(string licenseKey)
        {
            _licenseKey = licenseKey;
        }

        public String LicenseKey()
        {
            return _licenseKey;
        }
    }
}
