/*
 * Holds the Clever import settings that CleverConfigurationPersister stores as JSON: schools,
 * district, scheduled import, default access rights, username preference and admin users.
 */
using System.Collections.Generic;
using static ApplicationDataDLL.clsGroupsAccess;
using ApplicationDataDLL;
using ServerApp.Clever.Controllers;

namespace Server.CleverService
{
    public class CleverConfiguration
    {
        /// <summary>
        /// Collections and rights objects start non-null, so a default configuration has empty
        /// rather than null members. The scheduled time starts at zero ticks (DateTime.MinValue).
        /// UsernameMappingPreference keeps its enum default.
        /// </summary>
        public CleverConfiguration()
        {
            SchoolIds = new List<string>();
            DistrictId = "";
            ScheduledImportEnabled = false;
            ScheduledImportTime = new System.DateTime(0);
            DefaultExtendedGroupAccessRights = new clsExtendedGroupAccessRights();
            DefaultAccessRights = new clsAccessRight2();
            AdminUsers = new List<string>();
        }
        public IEnumerable<string> SchoolIds { get; set; }
        public string DistrictId { get; set; }

        public bool ScheduledImportEnabled { get; set; }
        public System.DateTime ScheduledImportTime { get; set; }
        public clsExtendedGroupAccessRights DefaultExtendedGroupAccessRights { get; set; }
        public clsAccessRight2 DefaultAccessRights { get; set; }
        public CleverUsernamePreference UsernameMappingPreference { get; set; }

        public IEnumerable<string> AdminUsers { get; set; }
    }
}
