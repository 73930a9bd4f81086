/*
 * Uniform response envelope for API calls: every instance starts with the shared source tag and
 * the service-error translation ID, and the Successful and Failure factories overwrite the fields
 * each outcome needs. Successful stamps the success translation ID and carries an optional
 * payload, while Failure leaves Data null and keeps either the default or a supplied translation
 * ID.
 */
using Newtonsoft.Json;

namespace SharedDataModels
{
    public class ApiResponse
    {
        /// <summary>
        /// These statics are public and writable, so changing them affects every ApiResponse built
        /// afterwards, including those from the factories.
        /// </summary>
        public static string ApiResponseSource = "shared-data";
        public static string DefaultTranslationId = "response.service-error";

        [JsonProperty("source")]
        public string Source { get; set; }

        [JsonProperty("success")]
        public bool Success { get; set; }

        [JsonProperty("data")]
        public object Data { get; set; }

        [JsonProperty("description")]
        public string Description { get; set; }

        [JsonProperty("translationId")]
        public string TranslationId { get; set; }

        /// <summary>
        /// Defaulting TranslationId here means a bare new ApiResponse() reads as a service error
        /// until the caller sets otherwise.
        /// </summary>
        public ApiResponse()
        {
            Source = ApiResponseSource;
            TranslationId = DefaultTranslationId;
        }

        public static ApiResponse Successful(object data = null, string description = "Success")
        {
            return new ApiResponse()
            {
                Success = true,
                Data = data,
                Description = description,
                TranslationId = "response.success",
            };
        }

        public static ApiResponse Failure(string description)
        {
            // Delegates to the two-argument overload so the default translation ID is applied in
            // one place.
            return Failure(description, DefaultTranslationId);
        }

        public static ApiResponse Failure(string description, string translationId)
        {
            return new ApiResponse()
            {
                Success = false,
                Description = description,
                TranslationId = translationId,
            };
        }
    }
}
