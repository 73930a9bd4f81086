/*
 * Maps Clever message names to handlers that take the message's string data and return a string
 * reply. Every handler delegates to the one CleverService given to the constructor.
 */
namespace Server.CleverService
{
    using System;
    using System.Collections.Generic;

    public class CleverMessageRouter : IMessageHandlerProvider
    {
        private readonly CleverService _cleverService;

        public CleverMessageRouter( CleverService cleverService) 
        {
            _cleverService = cleverService;
        }

        /// <summary>
        /// Builds a fresh dictionary on each call. Each lambda captures _cleverService, so all
        /// handlers act on that same instance.
        /// </summary>
        public IDictionary<string, Func<string, string>> GetMessageHandlers()
        {
            return new Dictionary<string, Func<string, string>>()
            {
                { "CLEVER_RETRIEVE_INFO", (d) => _cleverService.RetrieveInfo().Result },
                { "CLEVER_GET_INFO", (d) => _cleverService.GetInfo(d).Result },
                { "CLEVER_RETRIEVE_SCHOOL_IDS", (d) => MessageHandlers.ExceptionSafeHandler(d,_cleverService.RetrieveCleverSchoolIds) },
                { "CLEVER_RETRIEVE_DISTRICT_ID", (d) => MessageHandlers.ExceptionSafeHandler(d,_cleverService.RetrieveCleverDistrictId) },
                { "CLEVER_RETRIEVE_IMPORT_SCHEDULE", (d) => MessageHandlers.ExceptionSafeHandler(d,_cleverService.RetrieveImportSchedule) },
                { "CLEVER_GET_LAST_IMPORT_TIME", (d) => MessageHandlers.ExceptionSafeHandler(d,_cleverService.GetLastImportTime) },
                { "CLEVER_GET_LAST_IMPORT_STATUS", (d) => MessageHandlers.ExceptionSafeHandler(d,_cleverService.GetLastImportStatus) },
                { "CLEVER_IMPORT_GROUPS", (d) => _cleverService.CleverImport(d).Result },
                { "CLEVER_REMOVE_ALL_GROUPS", (d) => _cleverService.RemoveAllGroups() },
                { "CLEVER_RETRIEVE_ACCESS_RIGHTS", (d) => _cleverService.RetrieveConsoleAccessRights() },
                { "CLEVER_RETRIEVE_USERNAME_MAPPING_PREFERENCE", (d) => _cleverService.RetrieveUsernameMappingPreference() },
                { "CLEVER_RETRIEVE_ADMIN_USERS", (d) => _cleverService.RetrieveAdminUsers() },
                { "CLEVER_RETRIEVE_ALL_CONFIGURATION", (d) => MessageHandlers.ExceptionSafeHandler(d,_cleverService.RetrieveAllConfiguration) },
                { "CLEVER_SAVE_ALL_CONFIGURATION", (d) => MessageHandlers.ExceptionSafeHandler(d,_cleverService.SaveAllConfiguration) }
            };
        }
    }
}
