/*
 * Internal contract that takes an executable name to act on for dump file handling and returns
 * nothing.
 */
namespace Client.DumpFiles
{
    internal interface IDumpFileCreationController
    {
        void HandleExe(string executableName);
    }
}
