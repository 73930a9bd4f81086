/*
 * Counts licences in use for one licence type against a maximum. The maximum is read from a
 * supplied function on every check. Callers move the count by one with AssignLicense and
 * RevokeLicense, or set it outright, and ask HaveSpareLicenses before assigning. Neither
 * AssignLicense nor RevokeLicense checks the maximum or zero itself. Every change and check is
 * logged with the licence type.
 */
using System;
using System.Reflection;
using log4net;

namespace Server
{
    public class LicenseTracker
    {
        private int _licensesUsed;
        private readonly Func<int> _maxLicensesFunction;
        private readonly string _licenseType;
        private readonly ILog _logger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public LicenseTracker(Func<int> maxLicensesFunction, string licenseType)
        {
            _maxLicensesFunction = maxLicensesFunction;
            _licenseType = licenseType;
        }

        public int LicensesUsed { get { return _licensesUsed; } }

        public void AssignLicense()
        {
            _licensesUsed++;
            _logger.InfoFormat("Assigning {0} license. Licenses used: {1}", _licenseType, _licensesUsed);
        }

        public void RevokeLicense()
        {
            _licensesUsed--;
            _logger.InfoFormat("Revoking {0} license. Licenses used: {1}", _licenseType, _licensesUsed);
        }
        public void SetLicensesUsed(int licensesUsed)
        {
            _logger.InfoFormat("Setting used {0} licenses to {1}", _licenseType, licensesUsed);
            _licensesUsed = licensesUsed;
        }

        /// <summary>
        /// The maximum is re-read on each call, so a new limit applies at once. With 5 used and a
        /// maximum of 5 the answer is false; with 4 used it is true.
        /// </summary>
        public bool HaveSpareLicenses()
        {
            var result = _licensesUsed < _maxLicensesFunction.Invoke();
            _logger.InfoFormat("Spare {0} licenses? {1}", _licenseType, result);
            return result;
        }
    }
}
