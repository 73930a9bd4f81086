namespace DownloadService.RequestModel.Client.Responses
{
    public class ServiceResponse : ServiceObject
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ServiceResponse"/> class.
        /// </summary>
        /// <param name="rawData">The raw data.</param>
        public ServiceResponse(string rawData) : base(rawData)
        {
            
        }
    }
}
