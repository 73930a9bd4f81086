/*
 * Deserialises JSON text with Json.NET, returning default(T), such as null for reference types,
 * when the input is null instead of throwing.
 */
using Newtonsoft.Json;

namespace DownloadService.RequestModel.Client.Helper
{
    public static class Convertor
    {
        public static T ConvertJsonToObject<T>(string rawData)
        {
            return rawData == null ? default(T) : JsonConvert.DeserializeObject<T>(rawData);
        }
    }
}
