using System;
using System.IO;
using System.Reflection;
using System.Xml.Linq;

namespace ApplicationDataDLL
{
    public interface IApplicationData
    {
        clsTaltetraSettings TaltetraSettings { get; }
        clsLicence2 Licence { get; }
    }

    /// <summary>
    /// The application data of the server, console and client: the settings, groups, policies,
    /// managed policies and licence, read from the program's Data folder.
    /// </summary>
    public class clsApplicationData : IApplicationData
    {
        public const string ManagedPoliciesFileName = "ManagedPolicies.xml";

        /// <summary>Reads the data kept in the Data folder beside the program.</summary>
        public clsApplicationData()
            : this(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data"))
        {
        }

        /// <summary>Reads the data kept in the given folder; files that are missing give empty data.</summary>
        public clsApplicationData(string dataFolder)
        {
            DataFolder = dataFolder;
            TaltetraSettings = clsTaltetraSettings.Load(SettingsFile);
            TaltetraSettings.ConsoleAccessRights.ForEach(r => r._applicationData = this);
            Policies = new clsPolicies(Path.Combine(dataFolder, clsPolicies.PoliciesFileName));
            Groups = new clsGroups(Path.Combine(dataFolder, clsGroups.GroupsFileName), this);
            Licence = new clsLicence2(Path.Combine(dataFolder, clsLicence2.LicenceFileName));
            var managedPoliciesFile = Path.Combine(dataFolder, ManagedPoliciesFileName);
            ManagedPolicies = File.Exists(managedPoliciesFile)
                ? PolicyEngine.ManagedPolicies.Deserialise(XDocument.Load(managedPoliciesFile))
                : new PolicyEngine.ManagedPolicies(new PolicyEngine.ManagedPolicy[0]);
        }

        public string DataFolder { get; }

        private string SettingsFile => Path.Combine(DataFolder, clsTaltetraSettings.SettingsFileName);

        public clsTaltetraSettings TaltetraSettings { get; set; }

        public clsGroups Groups { get; set; }

        public clsPolicies Policies { get; set; }

        public clsLicence2 Licence { get; set; }

        public PolicyEngine.ManagedPolicies ManagedPolicies { get; set; }

        /// <summary>Group names as the server last sent them (console side).</summary>
        public string[] GroupsList { get; set; } = new string[0];

        /// <summary>Policy names as the server last sent them (console side).</summary>
        public string[] PolicyList { get; set; } = new string[0];

        public string ApplicationVersionForDisplay
        {
            get
            {
                var version = (Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly()).GetName().Version;
                return version.ToString(3);
            }
        }

        public void SaveSettings()
        {
            TaltetraSettings.Save(SettingsFile);
        }

        public static bool IsWindowsOperatingSystem(OperatingSystemType operatingSystem)
        {
            return operatingSystem == OperatingSystemType.Windows;
        }
    }
}
