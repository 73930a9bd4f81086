using System.Collections.Generic;
using System.Management;
using System.Text.RegularExpressions;

namespace FenviRen.Providers
{
    /// <summary>
    /// A member of the local Administrators group.
    /// </summary>
    public class LocalAdmin
    {
        public string Name { get; set; }
    }

    /// <summary>
    /// Lists the members of the local Administrators group (well-known SID S-1-5-32-544) through WMI.
    /// </summary>
    public class LocalAdminProvider
    {
        public IEnumerable<LocalAdmin> RetrieveLocalAdmins()
        {
            var admins = new List<LocalAdmin>();
            foreach (ManagementObject group in new ManagementObjectSearcher("select * from Win32_Group where SID = 'S-1-5-32-544'").Get())
            {
                foreach (ManagementObject member in new ManagementObjectSearcher("select * from Win32_GroupUser").Get())
                {
                    string groupRef = (string)member["GroupComponent"];
                    if (KeyOf(groupRef, "Domain") != (string)group["Domain"] || KeyOf(groupRef, "Name") != (string)group["Name"])
                        continue;
                    string partRef = (string)member["PartComponent"];
                    admins.Add(new LocalAdmin { Name = KeyOf(partRef, "Domain") + "\\" + KeyOf(partRef, "Name") });
                }
            }
            return admins;
        }

        /// <summary>The value of one key of a WMI object path, e.g. Name in Win32_Group.Domain="PC",Name="Administrators"</summary>
        private static string KeyOf(string objectPath, string key)
        {
            Match m = Regex.Match(objectPath ?? "", @"[.,]" + key + @"=""((?:[^""\\]|\\.)*)""");
            return m.Success ? Regex.Replace(m.Groups[1].Value, @"\\(.)", "$1") : null;
        }
    }
}
