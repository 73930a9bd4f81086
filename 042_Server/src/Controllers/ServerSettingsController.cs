/*
 * Exposes settings retrieval and profile application as connection-service POST endpoints.
 * Settings are read through a SchemeBasedSettingsRetriever built over the injected retriever.
 * Applying a profile is handed to a function supplied by the constructor's caller.
 */
using ConnectionServiceClient;
using MsmProfiles;
using MsmProfiles.SchemeBasedSettings;
using System;

namespace Server.Controllers
{
    public class ServerSettingsController
    {
        private readonly Func<Profile, ProfileScheme, ApiResponse> _applyProfileFunc;

        private readonly SchemeBasedSettingsRetriever _schemeBasedSettingsRetriever;

        public ServerSettingsController(
            ISettingsRetriever settingsRetriever,
            Func<Profile, ProfileScheme, ApiResponse> applyProfileFunc)
        {
            _applyProfileFunc = applyProfileFunc;
            // The scheme-based retriever is created here and is not injected, so it always wraps
            // the given settingsRetriever.
            _schemeBasedSettingsRetriever = new SchemeBasedSettingsRetriever(settingsRetriever);
        }

        /// <summary>
        /// This route needs no authorization. The result is wrapped in an object with a single
        /// Settings property.
        /// </summary>
        [ConnectionServicePost("RetrieveSettings", RequiresAuthorization = false)]
        public ApiResponse RetrieveSettings(Scheme scheme)
        {
            return ApiResponse.Successful(new { Settings = _schemeBasedSettingsRetriever.GetSettings(scheme) });
        }

        /// <summary>
        /// Authorized route that returns exactly what the unauthenticated RetrieveSettings route
        /// returns.
        /// </summary>
        [ConnectionServicePost("settings/retrievesettings", RequiresAuthorization = true)]
        public ApiResponse RetrieveServerSettings(Scheme scheme)
        {
            return RetrieveSettings(scheme);
        }

        [ConnectionServicePost("settings/applyprofile", RequiresAuthorization = true)]
        public ApiResponse ApplyProfile(Profile profile, ProfileScheme scheme)
        {
            // The response comes entirely from the injected function. This class adds no
            // validation or checks of its own.
            return _applyProfileFunc.Invoke(profile, scheme);
        }
    }
}
