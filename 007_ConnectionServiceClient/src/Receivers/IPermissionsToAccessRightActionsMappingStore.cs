using System.Collections.Generic;
using Taltetra.Service.Roles.Models;

namespace ConnectionServiceClient.Receivers
{
    /// <summary>
    /// Describes an entity that offers write access to the mapping and as such is the configuration manager of the mapping.
    /// </summary>
    public interface IPermissionsToAccessRightActionsMappingStore
    {
        /// <summary>
        /// Fill the mapping with a new mapping given an object.
        /// </summary>
        /// <param name="mapping">The mapping to set.</param>
        /// <remarks>
        /// This clears the existing mappings, then replaces it with a new one.
        /// </remarks>
        void SetMapping(Dictionary<PermissionModel, string> mapping);
    }
}
