using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using Definitions;
using GarneRo.Core;
using TaltetraCommon;

namespace ApplicationDataDLL
{
    /// <summary>
    /// The server's settings (Data/SettingsV2.xml): the Active Directory connection, cloud and console
    /// settings, the console access rights and the e-mail server.
    /// </summary>
    [Serializable]
    public partial class clsTaltetraSettings
    {
        public const string SettingsFileName = "SettingsV2.xml";

        public string ActiveDirectoryDomain { get; set; } = "";
        public string ActiveDirectoryComputer { get; set; } = "";
        public string ActiveDirectoryUsername { get; set; } = "";
        public string ActiveDirectoryPassword { get; set; } = "";
        public bool ActiveDirectoryUseFQDN { get; set; }
        public bool MobileDevicesSyncWithActiveDirectory { get; set; }
        public bool LogonIOSDevices { get; set; }
        public AdvancedActiveDirectorySettings AdvancedActiveDirectorySettings { get; set; } = new AdvancedActiveDirectorySettings();

        public clsCloudConfiguration CloudConfiguration { get; set; } = new clsCloudConfiguration();
        public bool CloudGoogleClassroomEnabled { get; set; }

        public clsConsoleAccessRights ConsoleAccessRights { get; set; } = new clsConsoleAccessRights();
        public string ConsolePassword { get; set; } = "";
        public string CustomBackImage { get; set; } = "";
        public GroupType DefaultBuiltInGroupType { get; set; } = GroupType.BuiltInUserGroup;
        public int DefaultLessonLengthInMinutes { get; set; } = 60;
        public string LogFileLocation { get; set; } = "";
        public List<string> SensitiveUsers { get; set; } = new List<string>();
        public bool ShowBuiltInComputerGroups { get; set; } = true;
        public bool ShowBuiltInUserGroups { get; set; } = true;
        public clsEmailSettings EmailsServerSettings { get; set; } = new clsEmailSettings();

        /// <summary>The cloud connection's settings.</summary>
        [Serializable]
        public class clsCloudConfiguration
        {
            /// <summary>Domain appended to cloud console users' names, e.g. "@school.org".</summary>
            public string ConsoleAccessRightsDomain { get; set; } = "";
        }

        /// <summary>Reads the settings from a file; a missing file gives the default settings.</summary>
        public static clsTaltetraSettings Load(string fileName)
        {
            if (!File.Exists(fileName))
                return new clsTaltetraSettings();
            return clsXMLSerialise.DeSerialise<clsTaltetraSettings>(File.ReadAllText(fileName)) ?? new clsTaltetraSettings();
        }

        public void Save(string fileName)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fileName)));
            File.WriteAllText(fileName, clsXMLSerialise.Serialise(this, null));
        }
    }

    /// <summary>The mail server that violation alerts are sent through.</summary>
    [Serializable]
    public class clsEmailSettings
    {
        public string ServerAddress { get; set; } = "";
        public int Port { get; set; } = 25;
        public string Username { get; set; } = "";
        public string Password { get; set; } = "";
        public string MailFrom { get; set; } = "";
        public bool UseSSLEncryption { get; set; }
        public bool DisableEncryption { get; set; }
        public string OAuthProvider { get; set; } = "";
    }
}
