/*
 * Answers two hash queries by mapping the message keys GET_GROUPS_HASH and GET_POLICY_HASH to
 * handlers. The handlers return the stored MD5 hash of the groups or of the policies held in the
 * shared application data. Both handlers ignore the message text.
 */
using ApplicationDataDLL;
using System;
using System.Collections.Generic;
using log4net;

namespace Server
{
    public class ApplicationDataMessageHandler : IMessageHandlerProvider
    {
        private readonly clsApplicationData _appData;
        public ApplicationDataMessageHandler(clsApplicationData appData)
        {
            _appData = appData;
        }

        

        /// <summary>
        /// A new dictionary is built on each call, so a caller can add or merge entries without
        /// affecting what other callers get.
        /// </summary>
        public IDictionary<string, Func<string,string>> GetMessageHandlers() =>
            new Dictionary<string, Func<string, string>>
            {
                {"GET_GROUPS_HASH", HandleGetGroupsHash},
                {"GET_POLICY_HASH", HandleGetPolicyHash}
            };

        public string HandleGetGroupsHash(string message)
        {
            return _appData.Groups.GroupsMD5Hash;
        }

        public string HandleGetPolicyHash(string message)
        {
            return _appData.Policies.PoliciesMD5Hash;
        }
    }
}
