using System.Configuration;

namespace DataBrokerClient.Client
{
    public static class Constants
    {
        public const string ApiPrefix = "sources/PostDataFromClient";

        public const string ApiBlobPrefix = "sources/PostBlob/";

        public const string ApiBrokerVersion = "api/version";

        public const string school = "school";

        public const string client_status = "client_status";

        /// <summary>
        /// To store Blob Width found in config file
        /// </summary>
        public static readonly int Width;
        /// <summary>
        /// To store Blob Height found in config file
        /// </summary>
        public static readonly int Height;
        /// <summary>
        ///  Initializes a new instance of the <see cref="Constants" /> class
        /// </summary>
        static Constants()
        {
            Width = string.IsNullOrEmpty(ConfigurationManager.AppSettings["BlobWidth"]) ? 180 : int.Parse(ConfigurationManager.AppSettings["BlobWidth"]);
            Height = string.IsNullOrEmpty(ConfigurationManager.AppSettings["BlobHeight"]) ? 180 : int.Parse(ConfigurationManager.AppSettings["BlobHeight"]);
        }
    }
}
