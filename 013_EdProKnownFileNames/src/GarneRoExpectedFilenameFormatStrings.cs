/*
 * Holds the file-name patterns for server and client installers and packages, where {0} marks the
 * spot a version string may be inserted.
 */
namespace EdProKnownFileNames
{
    public static class GarneRoExpectedFilenameFormatStrings
    {
        public const string ServerMSI = "TaltetraServerSetup{0}.msi";
        public const string WindowsClientMSI = "TaltetraClientSetup{0}.msi";
        public const string WindowsClientZIP = "TaltetraClient{0}.zip";
        public const string MacClientZIP = "TaltetraClientSetupMAC{0}.zip";
        public const string ManagedPoliciesZIP = "ManagedPolicies.zip";
    }
}
