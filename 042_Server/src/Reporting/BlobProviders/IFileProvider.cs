namespace Server.Reporting.BlobProviders
{
    /// <summary>
    /// This is a provider interface for _BLOB_ files in the reporting engine. Nothing to do with get file from string at app startup
    /// </summary>
    public interface IFileProvider
    {
        string FindFile(string id);
    }
}
