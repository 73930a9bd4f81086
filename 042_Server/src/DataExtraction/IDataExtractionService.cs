using System.Threading.Tasks;

namespace Server.DataExtraction
{
    /// <summary>
    /// IDataExtractionService is responsible for managing the extraction of data from within Taltetra
    /// </summary>
    public interface IDataExtractionService
    {
        Task Start();
        void CancelTimeout();
    }
}
