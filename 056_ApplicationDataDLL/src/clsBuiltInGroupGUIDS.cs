using System;
using System.Security.Cryptography;
using System.Text;

namespace ApplicationDataDLL
{
    /// <summary>The fixed GUIDs of the server's built-in groups, the same on every server.</summary>
    public static class clsBuiltInGroupGUIDS
    {
        /// <summary>
        /// The groups that 042's ManageController fills have the ids its lessons record them under; any other GUID is
        /// formed from the group's name, so it never changes between runs or servers.
        /// </summary>
        public static string GetBuiltInGroupGuid(BuiltInGroups group)
        {
            switch (group)
            {
                case BuiltInGroups.LockComputers:
                case BuiltInGroups.LockedScreensUsers:
                    return "SCREENSLOCKED";
                case BuiltInGroups.LockedScreensComputers:
                    return "SCREENSLOCKEDCOMPUTER";
                case BuiltInGroups.DisabledInternet:
                case BuiltInGroups.InternetDisabledUsers:
                    return "INTERNETBANNED";
                case BuiltInGroups.InternetDisabledComputers:
                    return "INTERNETBANNEDCOMPUTER";
            }
            using (var md5 = MD5.Create())
            {
                var hash = md5.ComputeHash(Encoding.UTF8.GetBytes("BuiltInGroup:" + group));
                return new Guid(hash).ToString().ToUpperInvariant();
            }
        }
    }

    /// <summary>Log on and log off records of the computers.</summary>
    public class clsComputerLoggingV2
    {
        public enum ComputerLogTypeV2
        {
            LogOn,
            LogOff,
        }
    }

    /// <summary>The certificate a client presents, with its password, as the server imports it.</summary>
    [Serializable]
    public class ClientCertificateInfo
    {
        public ClientCertificateInfo()
        {
        }

        public ClientCertificateInfo(string certificateName, string password)
        {
            CertificateName = certificateName;
            Password = password;
        }

        public string CertificateName { get; set; }

        public string Password { get; set; }
    }
}
