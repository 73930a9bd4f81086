/*
 * Builds clsAccessRight2 entries from a permissions state and applies the cloud's
 * permission-to-field mapping to them. The mapper gathers each user's permissions from their roles
 * and splits each mapping value on commas. Plain targets are set as boolean fields and
 * "Field=number" targets as integer fields, both by reflection. The store holds the mapping the
 * receiver sets and hands it to the mapper on each run.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ApplicationDataDLL;
using ConnectionServiceClient.Extensions;
using Definitions;
using Taltetra.Device.Client.Models;
using Taltetra.Service.Common.Models;
using Taltetra.Service.Roles.Models;
using Taltetra.Service.Users.Models;
using log4net;

namespace ConnectionServiceClient.Receivers
{
    public class PermissionsStateTransformer : IPermissionsStateTransformer
    {
        private IAccessRightsFactory Factory { get; }
        private IPermissionsToAccessRightActionsMapper PermissionsToAccessRightActionsMapper { get; }
        private clsApplicationData ApplicationData { get; }

        public PermissionsStateTransformer(IAccessRightsFactory factory, IPermissionsToAccessRightActionsMapper mapper, clsApplicationData applicationData)
        {
            Factory = factory;
            PermissionsToAccessRightActionsMapper = mapper;
            ApplicationData = applicationData;
        }

        /// <summary>
        /// Lazy: each enumeration calls the factory again for every user. Users whose role ids have
        /// no entry in the state's roles still get an entry, just with no mapped permissions.
        /// </summary>
        public IEnumerable<clsAccessRight2> Transform(PermissionsState state)
        {
            return state.Users.Select(kvp => kvp.Value)
                              .Select(user => CreateRightsFromUserModel(user, state.Roles));
        }

        private clsAccessRight2 CreateRightsFromUserModel(UserModel userModel, Dictionary<string, RoleModel> stateRoles)
        {
            return Factory.Create(rights =>
            {
                rights.IsCloudUser = true;
                rights.CloudId = userModel.UserId;
                rights.EntityName = userModel.Email;
                rights.Revision = userModel.Revision;

                // Without application data the entry gets neither full access nor the group list.
                if (ApplicationData != null)
                {
                    rights.FullAccess = true;

                    var groups = ApplicationData.Groups.CopyOfGroupList;

                    // Grants full control on every group whose PersonalGroup is false.
                    rights.GroupsConsoleCanAccess = (from @group in groups where @group.PersonalGroup == false select new clsGroupsAccess(@group.Name, AccessType.FullControl)).ToList();
                }

                // Runs last, so mapped fields override anything set above, such as FullAccess,
                // when the mapping names them.
                PermissionsToAccessRightActionsMapper.ApplyPermissions(rights, userModel, stateRoles);
            });
        }

    }

    public class PermissionsToAccessRightActionsMapper : IPermissionsToAccessRightActionsMapper
    {
        private IPermissionsToAccessRightActionsMappingProvider MappingProvider { get; }
        /// <summary>
        /// Defines PermissionModel equality for the user's permission set, so the same permission
        /// granted by several roles counts once.
        /// </summary>
        private readonly PermissionModelComparer _comparer = new PermissionModelComparer();
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public PermissionsToAccessRightActionsMapper(IPermissionsToAccessRightActionsMappingProvider mappingProvider)
        {
            MappingProvider = mappingProvider;
        }

        public void ApplyPermissions(clsAccessRight2 rights, UserModel userModel, Dictionary<string, RoleModel> stateRoles)
        {
            // Takes the permissions of every state role whose key appears in the user's role list.
            // Role ids with no entry in stateRoles add nothing.
            var userPermissions = new HashSet<PermissionModel>(
                    from role in stateRoles
                    where userModel.Roles.Contains(role.Key)
                    from permission in role.Value.Permissions
                    select permission
                ,_comparer);

            // Expands multi-target values. For example, key Logs.Read with value "CanView,Level=2"
            // yields one pair for "CanView" and one for "Level=2".
            var oneToOneMappings = (from kvp in MappingProvider.Mapping
                from v in kvp.Value.Split(',')
                select new KeyValuePair<PermissionModel, string>(kvp.Key, v)).ToList();

            HandleBooleanAccessRights(rights, oneToOneMappings, userPermissions);
            HandleEnumAccessRights(rights, oneToOneMappings, userPermissions);
        }

        private static void HandleBooleanAccessRights(clsAccessRight2 rights, 
            IEnumerable<KeyValuePair<PermissionModel, string>> oneToOneMappings,
            ICollection<PermissionModel> userPermissions)
        {
            // Every boolean field named in the mapping is set, even when the user lacks the
            // permission. Its value is whether the user holds the permission, so unheld mappings
            // actively write false.
            var booleanAccessRights = GenerateAccessRightChanges(
                oneToOneMappings.Where(kvp => AccessRightIsBoolean(kvp.Value)),
                ExtractBooleanAccessRightFieldName,
                model => true,
                kvp => userPermissions.Contains(kvp.Key),
                ResolveBooleanAccessRightValue
            );

            ApplyChangesToAccessRights(rights, booleanAccessRights);
        }

        private static void HandleEnumAccessRights(clsAccessRight2 rights, 
            IEnumerable<KeyValuePair<PermissionModel, string>> oneToOneMappings,
            ICollection<PermissionModel> userPermissions)
        {
            // Integer fields are written only for permissions the user holds. Unheld ones leave
            // the field as the factory and earlier steps set it.
            var enumAccessRights = GenerateAccessRightChanges(
                oneToOneMappings.Where(kvp => AccessRightIsEnum(kvp.Value)),
                ExtractEnumAccessRightFieldName,
                userPermissions.Contains,
                ExtractEnumAccessRightValue,
                ResolveEnumAccessRightValue
            );

            ApplyChangesToAccessRights(rights, enumAccessRights);
        }

        /// <summary>
        /// Builds field-name-to-value changes before anything is written. The resolver combines
        /// repeats of the same field seen earlier in this pass.
        /// </summary>
        private static Dictionary<string, T> GenerateAccessRightChanges<T>(
            IEnumerable<KeyValuePair<PermissionModel, string>> permissionToAccessRightMappings,
            Func<KeyValuePair<PermissionModel, string>, string> extractAccessRightFieldName,
            Func<PermissionModel, bool> shouldSetAccessRight,
            Func<KeyValuePair<PermissionModel, string>, T> extractValue,
            Func<string, IReadOnlyDictionary<string, T>, T, T> resolveValue)
        {
            var toReturn = new Dictionary<string, T>();

            foreach (var kvp in permissionToAccessRightMappings)
            {
                var accessRightFieldName = extractAccessRightFieldName(kvp);
                if (shouldSetAccessRight(kvp.Key))
                {
                    var value = extractValue(kvp);
                    toReturn[accessRightFieldName] = resolveValue(accessRightFieldName, toReturn, value);
                }
            }

            return toReturn;
        }

        private static bool AccessRightIsBoolean(string value)
        {
            return !AccessRightIsEnum(value);
        }

        private static bool AccessRightIsEnum(string value)
        {
            // Any "=" marks an integer target; everything else is treated as a boolean field name.
            return value.Contains("=");
        }

        private static string ExtractBooleanAccessRightFieldName(KeyValuePair<PermissionModel, string> permissionToAccessRightMapping)
        {
            return permissionToAccessRightMapping.Value;
        }

        private static string ExtractEnumAccessRightFieldName(KeyValuePair<PermissionModel, string> permissionToAccessRightMapping)
        {
            // Takes the text before the first "=", so "Level=2" targets field "Level".
            return permissionToAccessRightMapping.Value.Split('=').First();
        }

        private static int ExtractEnumAccessRightValue(KeyValuePair<PermissionModel, string> permissionToAccessRightMapping)
        {
            int value;
            // Index 1 always exists, because only values containing "=" reach here. Text that does
            // not parse as an int gives 0, and anything after a second "=" is ignored.
            int.TryParse(permissionToAccessRightMapping.Value.Split('=')[1], out value);
            return value;
        }

        private static bool ResolveBooleanAccessRightValue(string accessRightFieldName, IReadOnlyDictionary<string, bool> existingValues, bool newValue)
        {
            // Combines with OR. If field X is mapped from P1 and P2 and the user holds only P2,
            // the result is false then true, giving true.
            return existingValues.ContainsKey(accessRightFieldName) ?
                (existingValues[accessRightFieldName] | newValue) :
                newValue;
        }

        /// <summary>
        /// Later mappings for the same field overwrite earlier ones in mapping order.
        /// </summary>
        private static int ResolveEnumAccessRightValue(string accessRightFieldName, IReadOnlyDictionary<string, int> existingValues, int newValue)
        {
            // As aggregating works on enums means anything else than a one to one 
            // mappings, we don't aggregate, just set the new value
            return newValue;
        }

        private static void ApplyChangesToAccessRights<T>(clsAccessRight2 rights, Dictionary<string, T> newValues)
        {
            foreach (var kvp in newValues)
            {
                var accessRightFieldName = kvp.Key;
                var value = kvp.Value;

                Log.Debug($"Setting access right action for {accessRightFieldName} to {value}");

                // A name with no public field is logged as a warning and skipped, and the
                // remaining fields are still set.
                if (!rights.SetField(accessRightFieldName, value))
                {
                    Log.Warn($"Failed to set access right action for '{accessRightFieldName}' to {value}");
                }
            }
        }
    }

    public class PermissionsToAccessRightActionsMappingStore : IPermissionsToAccessRightActionsMappingProvider, IPermissionsToAccessRightActionsMappingStore
    {
        /// <summary>
        /// Starts empty, so before any mapping arrives users get no mapped permissions. SetMapping
        /// swaps in the caller's dictionary reference.
        /// </summary>
        public Dictionary<PermissionModel, string> Mapping { get; private set; } = new Dictionary<PermissionModel, string>();

        public void SetMapping(Dictionary<PermissionModel, string> mapping)
        {
            Mapping = mapping;
        }
    }
}
