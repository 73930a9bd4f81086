// Stand-in for the Windows Runtime's Windows.Management.Deployment.PackageManager and
// Windows.ApplicationModel.Package (the Store apps installed for a user), which exist on Windows 8 and later only.
// The installed packages are the lines of the file named by the environment variable APPX_PACKAGES_FILE:
// "PackageFullName<TAB>DisplayName<TAB>Command" (display name and command optional; 038 runs the command as the app), e.g.
// "Microsoft.WindowsCalculator_10.1910.0.0_x64__8wekyb3d8bbwe<TAB>Calculator". No file: no packages.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Windows.ApplicationModel
{
    public sealed class PackageId
    {
        internal PackageId(string fullName)
        {
            FullName = fullName;
            string[] parts = fullName.Split('_');
            Name = parts[0];
            Publisher = parts.Length > 4 ? parts[4] : "";
        }

        public string FullName { get; }

        /// <summary>The package name, the part of the full name before the version.</summary>
        public string Name { get; }

        /// <summary>The publisher id, the last part of the full name.</summary>
        public string Publisher { get; }
    }

    public sealed class Package
    {
        internal Package(string fullName, string displayName)
        {
            Id = new PackageId(fullName);
            DisplayName = string.IsNullOrEmpty(displayName) ? Id.Name : displayName;
        }

        public PackageId Id { get; }

        public string DisplayName { get; }
    }
}

namespace Windows.Management.Deployment
{
    using Windows.ApplicationModel;

    public sealed class PackageManager
    {
        /// <summary>The packages of the user with this SID; "" is the current user (the only user here).</summary>
        public IEnumerable<Package> FindPackagesForUser(string userSecurityId)
        {
            string file = Environment.GetEnvironmentVariable("APPX_PACKAGES_FILE");
            if (userSecurityId != "" || string.IsNullOrEmpty(file) || !File.Exists(file))
            {
                return Enumerable.Empty<Package>();
            }
            return File.ReadAllLines(file)
                .Where(line => line.Trim().Length > 0)
                .Select(line => line.Split('\t'))
                .Select(fields => new Package(fields[0].Trim(), fields.Length > 1 ? fields[1].Trim() : null))
                .ToList();
        }
    }
}
