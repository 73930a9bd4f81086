/*
 * Makes sure a file exists, then adds an allow rule giving the Everyone (world SID) group full
 * control of it.
 */
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;

namespace Client
{
    public static class FilePermissions
    {
        public static void GrantEveryoneFullAccessToFile(string fullPath)
        {
            if (!File.Exists(fullPath))
            {
                // Dispose closes the handle File.Create opens, so the file is not left locked; an
                // existing file keeps its contents.
                File.Create(fullPath).Dispose();
            }

            var dInfo = new DirectoryInfo(fullPath);

            var dSecurity = dInfo.GetAccessControl();

            dSecurity.AddAccessRule(new FileSystemAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null), FileSystemRights.FullControl, InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, PropagationFlags.NoPropagateInherit, AccessControlType.Allow));

            dInfo.SetAccessControl(dSecurity);
        }
    }
}
