using System;
using System.Management;

namespace FenviRen.Providers
{
    /// <summary>
    /// Free space of a physical disk: the sum over the logical disks on its partitions, in MB.
    /// </summary>
    public class FreeDiskSpaceProvider
    {
        public string RetrieveFreeDiskSpaceInMb(string diskDeviceId)
        {
            ulong free = 0;
            string diskKey = "DeviceID=\"" + diskDeviceId.Replace(@"\", @"\\") + "\"";
            foreach (ManagementObject diskToPartition in new ManagementObjectSearcher("select * from Win32_DiskDriveToDiskPartition").Get())
            {
                if (!((string)diskToPartition["Antecedent"]).EndsWith(diskKey, StringComparison.OrdinalIgnoreCase))
                    continue;
                string partition = (string)diskToPartition["Dependent"];
                foreach (ManagementObject partitionToLogical in new ManagementObjectSearcher("select * from Win32_LogicalDiskToPartition").Get())
                {
                    if (!string.Equals(Key((string)partitionToLogical["Antecedent"]), Key(partition), StringComparison.OrdinalIgnoreCase))
                        continue;
                    string logical = Key((string)partitionToLogical["Dependent"]);
                    string drive = logical.Substring(logical.IndexOf('"') + 1).TrimEnd('"');
                    foreach (ManagementObject disk in new ManagementObjectSearcher("select FreeSpace from Win32_LogicalDisk where DeviceID = '" + drive + "'").Get())
                        free += Convert.ToUInt64(disk["FreeSpace"]);
                }
            }
            return (free / (1024 * 1024)).ToString();
        }

        /// <summary>The class-and-key part of a WMI object path (after the namespace).</summary>
        private static string Key(string objectPath)
        {
            return objectPath.Substring(objectPath.IndexOf(':') + 1);
        }
    }
}
