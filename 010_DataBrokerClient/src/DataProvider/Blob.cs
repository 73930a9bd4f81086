/*
 * Describes a fetched binary blob with a status and an error message. New instances start Ok with
 * empty data and type, and BadBlob builds an Error instance carrying the message.
 */
namespace DataBrokerClient.DataProvider
{
    public class Blob
    {
        public Blob()
        {
            Status = BlobStatus.Ok;
            ErrorMessage = "";
            Data = new byte[0];
            Type = string.Empty;
        }

        public BlobStatus Status { get; set; }

        public string ErrorMessage { get; set; }

        public byte[] Data { get; set; }

        public string Type { get; set; }

        public static Blob BadBlob(string message)
        {
            return new Blob { Status = BlobStatus.Error, ErrorMessage = message };
        }
    }
}
