namespace Server.Data
{
    public class StreamableDataSourceConfig
    {
        public bool RetrieveItemsByCommonId { get; set; }
        public bool StreamInNewestFirstOrder { get; set; }
        public bool StreamInCommonIdOrder { get; set; }
        public int MaximumRowsFromDb { get; set; } = 1000;
    }
}
