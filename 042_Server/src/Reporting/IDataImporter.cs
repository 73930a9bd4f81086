namespace Server.Reporting
{
    /// <summary>
    /// Import data from DB into DataProvider
    /// </summary>
    public interface IDataImporter
    {
        void ImportData();
    }
}
