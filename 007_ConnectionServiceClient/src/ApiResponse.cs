/*
 * Builds the JSON envelope returned to the connection service. Each instance carries the fixed
 * source "edpro", a success flag, an auth status string, optional data, a description and a
 * translation id. Callers use the static factories rather than setting properties by hand.
 * Successful marks the response Authorized. Every Failure overload marks it unsuccessful, defaults
 * to Authorized unless a status is passed, and falls back to DefaultTranslationId when no id is
 * given.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ConnectionServiceClient
{
    public class ApiResponse
    {
        /// <summary>
        /// The translation id used by any failure that is not given one. AuthorizationCheck also
        /// passes it explicitly for rejected access tokens.
        /// </summary>
        public const string DefaultTranslationId = "response.service-error";

        /// <summary>
        /// Source has only a getter, so this constructor is the one place it is set.
        /// </summary>
        public ApiResponse()
        {
            Source = "edpro";
        }

        [JsonProperty("source")]
        public string Source { get; }

        [JsonProperty("success")]
        public bool Success { get; set; }
        
        [JsonProperty("authstatus")]
        public string AuthStatus { get; set; }

        [JsonProperty("data")]
        public JToken Data { get; set; }

        [JsonProperty("description")]
        public string Description { get; set; }
        
        [JsonProperty("translationId")]
        public string TranslationId { get; set; }

        /// <summary>
        /// A null data argument is replaced by the string "OK", so a successful response always has
        /// a non-null data token.
        /// </summary>
        public static ApiResponse Successful(object data = null, string description = "Success",
            string translationId = "response.success") =>
            new ApiResponse
            {
                Success = true, 
                AuthStatus = ResponseStatus.Authorized.ToString(),
                Data = JToken.FromObject(data ?? "OK"), 
                Description = description,
                TranslationId = translationId
            };

        /// <summary>
        /// These two overloads only supply ResponseStatus.Authorized, so the failure is reported as
        /// a logic error rather than an authentication one.
        /// </summary>
        public static ApiResponse Failure(string description) =>
            Failure(ResponseStatus.Authorized, description);

        public static ApiResponse Failure(string description, string translationId) =>
            Failure(ResponseStatus.Authorized, description, translationId);

        /// <summary>
        /// Sets no Data, so the data token stays null in these failures.
        /// </summary>
        public static ApiResponse Failure(ResponseStatus status, string description) =>
            new ApiResponse
            {
                Success = false, 
                AuthStatus = status.ToString(),
                Description = description, 
                TranslationId = DefaultTranslationId
            };

        public static ApiResponse Failure(ResponseStatus status, string description, string translationId) =>
            new ApiResponse
            {
                Success = false,
                AuthStatus = status.ToString(),
                Description = description,
                TranslationId = translationId
            };

        public static ApiResponse Failure(string description, object data) =>
            new ApiResponse
            {
                Success = false,
                Data = JToken.FromObject(data),
                AuthStatus = ResponseStatus.Authorized.ToString(),
                Description = description,
                TranslationId = DefaultTranslationId
            };

        public static ApiResponse Failure(string description, object data, string translationId) =>
            new ApiResponse
            {
                Success = false,
                Data = JToken.FromObject(data),
                AuthStatus = ResponseStatus.Authorized.ToString(),
                Description = description,
                TranslationId = translationId
            };

        /// <summary>
        /// AuthStatus holds the enum's name, so it serializes as the text "Authorized" or
        /// "NotAuthorized".
        /// </summary>
        public enum ResponseStatus
        {
            Authorized,
            NotAuthorized
        }
    }
}
