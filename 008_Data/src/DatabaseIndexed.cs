using Newtonsoft.Json;

namespace Data {
    public class DatabaseIndexed<T> {
        public DatabaseIndexed() { }
        public DatabaseIndexed(T value, long databaseId) {
            Value = value;
            DatabaseId = databaseId;
        }

        [JsonProperty("value")]
        public T Value { get; set; }

        [JsonProperty("databaseId")]
        public long DatabaseId { get; set; }
    }
}
