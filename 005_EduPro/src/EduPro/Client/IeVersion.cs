/*
 * Holds IE's version and svcVersion strings read from the registry and derives a major version
 * number from them.
 */
using System.Linq;

namespace EduPro.Client
{
    class IeVersion
    {
        public IeVersion()
        {
            Version = "";
            SvcVersion = "";
        }

        public IeVersion(string version, string svcVersion)
        {
            // Nulls become empty strings so that MajorVersion can split them without null checks.
            Version = version ?? "";
            SvcVersion = svcVersion ?? "";
        }

        public string Version { get; private set; }

        public string SvcVersion { get; private set; }

        public int MajorVersion
        {
            get
            {
                var svcMajor = SvcVersion.Split('.').FirstOrDefault();
                var major = Version.Split('.').FirstOrDefault();

                // svcVersion takes priority, so svcVersion "11.0.9600" with version "9.11.9600"
                // gives 11. If neither leading part parses, the result is 0.
                if(int.TryParse(svcMajor, out int ret)) return ret;
                if (int.TryParse(major, out ret)) return ret;
                return 0;
            }
        }

        public override string ToString()
        {
            return $"IE Version: {SvcVersion} : {Version}";
        }
    }
}
