/*
 * Keeps the console's stored access rights in step with a permissions state pushed from the cloud,
 * and stores the mapping from cloud permissions to access-right fields. Entries are split into
 * cloud and non-cloud users through comparators from the factory. Rights for cloud users are built
 * by the transformer and then added to or removed from AccessRights. PermissionsMappingChanged
 * only replaces the stored mapping, which the transformer's mapper reads on its next run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ApplicationDataDLL;
using GarneRo.Core.Extensions;
using Taltetra.Device.Client.Actors;
using Taltetra.Device.Client.Models;
using Taltetra.Service.Common.Models;
using Taltetra.Service.Roles.Models;
using log4net;


namespace ConnectionServiceClient.Receivers
{
    public class PermissionsStateReceiver : IPermissionsStateReceiver
    {
        private IPermissionsStateTransformer Transformer { get; }
        private IClsConsoleAccessRights AccessRights { get; }
        private IAccessRightsComparatorFactory ComparatorFactory { get; }
        private IPermissionsToAccessRightActionsMappingStore MappingStore { get; }
        private ICloudDomainSettingProvider DomainSettingProvider { get; }
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public PermissionsStateReceiver(IPermissionsStateTransformer transformer, IClsConsoleAccessRights accessRights,
            IAccessRightsComparatorFactory comparatorFactory, IPermissionsToAccessRightActionsMappingStore mappingStore, ICloudDomainSettingProvider domainSettingProvider)
        {
            Transformer = transformer;
            AccessRights = accessRights;
            ComparatorFactory = comparatorFactory;
            MappingStore = mappingStore;
            DomainSettingProvider = domainSettingProvider;
        }

        /// <summary>
        /// The order matters. UpdateUsers looks up state.Users by each stored cloud entry's
        /// CloudId, so entries absent from the state must already be gone. CreateNewUsers runs
        /// before UpdateUsers, and its entries carry the state's revision, so they are not replaced
        /// again.
        /// </summary>
        public void PermissionsChanged(PermissionsState state)
        {
            RemoveNonCloudUsersInState(state);
            RemoveDeletedUsers(state);
            CreateNewUsers(state);
            UpdateUsers(state);
        }

        /// <summary>
        /// Keys have the form "Area.Key". For example, "Logs.Read" becomes Area "Logs" and Key
        /// "Read", mapped to the unchanged value string. ToDictionary uses PermissionModel's
        /// default equality, so two entries it judges equal throw ArgumentException.
        /// </summary>
        public void PermissionsMappingChanged(Dictionary<string, string> mapping)
        {
            var deconstructedMappings =
                from kvp in mapping
                select new DeconstructedPermissionsMapping
                {
                    KeyParts = kvp.Key.Split('.'),
                    Value = kvp.Value
                };

            var permissionModelMapping = deconstructedMappings
                .Where(ValidMappingEntry)
                .ToDictionary(
                    CreatePermissionModel,
                    deconstructedMapping => deconstructedMapping.Value);

            MappingStore.SetMapping(permissionModelMapping);
        }

        /// <summary>
        /// A key with no dot, or with more than one dot, is dropped from the mapping.
        /// </summary>
        private static bool ValidMappingEntry(DeconstructedPermissionsMapping mapping)
        {
            return mapping.KeyParts.Length == 2;
        }

        private static PermissionModel CreatePermissionModel(DeconstructedPermissionsMapping mapping)
        {
            string[] keys = mapping.KeyParts;

            return new PermissionModel
            {
                Area = keys[0],
                Key = keys[1]
            };
        }

        private void RemoveNonCloudUsersInState(PermissionsState state)
        {
            // This is a lazy query, so it is re-run for each Any call. Emails are lowercased and
            // entity names are lowercased below, but the domain is not.
            var emails = state.Users.Select(kvp => kvp.Value).Select(userModel => userModel.Email.ToLower());
            var domain = DomainSettingProvider.Domain();

            Func<string, string> appendDomainIfNeeded = name => name.EndsWith(domain) ? name : name + domain;


            Func<clsAccessRight2, bool> nameMatchesEmail = user =>
            {
                var name = user.EntityName.ToLower();
                // If the domain suffix is S, an email "ann"+S matches an entity named "ann" or
                // "ann"+S. An email not ending in S must equal the name exactly.
                return emails.Any(email => (email.EndsWith(domain)) ? email == appendDomainIfNeeded(name) : email == name);
            };

            // Removes local non-cloud entries whose names belong to a cloud user in the state, so
            // the same person is not listed twice.
            NonCloudUsersRights().Where(nameMatchesEmail)
                                 .ForEach(RemoveAccessRightByEntityName);
        }

        private void RemoveAccessRightByEntityName(clsAccessRight2 right)
        {
            Log.InfoFormat("Removing access rights user '{0}'", right.EntityName);
            AccessRights.RemoveFirstFound(ComparatorFactory.CreateEntityNameComparator(right.EntityName));
        }


        private void RemoveDeletedUsers(PermissionsState state)
        {
            CloudUsersRights()
                .Where(right => !StateContainsMatchingRight(state, right))
                .ForEach(RemoveAccessRightByCloudId);
        }

        private static bool StateContainsMatchingRight(PermissionsState state, clsAccessRight2 right)
        {
            // Matches on the state's dictionary keys, not on each UserModel's own id.
            return state.Users.Keys.Contains(right.CloudId);
        }

        private void RemoveAccessRightByCloudId(clsAccessRight2 right)
        {
            Log.InfoFormat("Removing access rights user '{0}'", right.EntityName);
            AccessRights.RemoveFirstFound(ComparatorFactory.CreateCloudIdComparator(right.CloudId));
        }

        private void CreateNewUsers(PermissionsState state)
        {
            AddAccessRightsFromState(FilterNewUsersState(state));
        }

        private void AddAccessRightsFromState(PermissionsState newUsersState)
        {
            Transformer.Transform(newUsersState).ForEach(AddAccessRight);
        }

        private void AddAccessRight(clsAccessRight2 right)
        {
            Log.InfoFormat("Creating access rights user '{0}'", right.EntityName);
            AccessRights.AddAccessRight(right);
        }

        private PermissionsState FilterNewUsersState(PermissionsState state)
        {
            var cloudUsersRights = CloudUsersRights();

            return new PermissionsState
            {
                Users = state.Users.Where(kvp => UserIsNew(cloudUsersRights, kvp.Key))
                             .ToDictionary(kvp => kvp.Key, kvp => kvp.Value),
                Roles = state.Roles
            };
        }

        private static bool UserIsNew(IEnumerable<clsAccessRight2> cloudUsersRight, string cloudId)
        {
            // All is true on an empty sequence, so with no stored cloud entries every state user
            // counts as new.
            return cloudUsersRight.All(c => c.CloudId != cloudId);
        }

        private void UpdateUsers(PermissionsState state)
        {
            var newState = FilterModifiedUsersState(state);
            Transformer.Transform(newState).ForEach(UpdateAccessRight);
        }

        private PermissionsState FilterModifiedUsersState(PermissionsState state)
        {
            // The indexer throws KeyNotFoundException for a CloudId missing from the state.
            // ToDictionary below forces this query before any update changes the stored rights.
            var modifiedUsers = CloudUsersRights()
                .Where(cu => cu.Revision != state.Users[cu.CloudId].Revision)
                .Select(mu => mu.CloudId);

            return new PermissionsState
            {
                Users = state.Users.Where(kvp => modifiedUsers.Contains(kvp.Key))
                             .ToDictionary(kvp => kvp.Key, kvp => kvp.Value),
                Roles = state.Roles
            };
        }

        private void UpdateAccessRight(clsAccessRight2 right)
        {
            // A modified user is replaced rather than edited: the old entry is removed by CloudId
            // and the freshly built one is added.
            RemoveAccessRightByCloudId(right);
            AddAccessRight(right);
        }

        private IEnumerable<clsAccessRight2> CloudUsersRights()
        {
            // Filter is called again on every use, so each step sees the removals and additions
            // made by earlier steps.
            return AccessRights.Filter(ComparatorFactory.CreateCloudUserComparator())
                                      .Select(r => r.Item);
        }

        private IEnumerable<clsAccessRight2> NonCloudUsersRights()
        {
            return AccessRights.Filter(ComparatorFactory.CreateNonCloudUserComparator())
                                      .Select(r => r.Item);
        }
    }
}
