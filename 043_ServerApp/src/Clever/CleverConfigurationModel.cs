using System;
using System.Collections.Generic;

namespace ServerApp.Clever
{
    public class CleverConfigurationModel
    {
        public CleverConfigurationModel()
        {
            SchoolIds = new List<string>();
            DistrictId = "";
            ScheduledImportEnabled = false;
            ScheduledImportTime = new DateTime(0);
        }

        public List<string> SchoolIds { get; set; }

        public string DistrictId { get; set; }

        public bool ScheduledImportEnabled { get; set; }

        public DateTime ScheduledImportTime { get; set; }
    }
}
