using System.Collections.Generic;
using Taltetra.Service.Roles.Models;

namespace ConnectionServiceClient.Receivers
{
    /// <summary>
    /// Describes a class that provides readonly access to a <see cref="Mapping"/>.
    /// </summary>
    public interface IPermissionsToAccessRightActionsMappingProvider
    {
        /// <summary>
        /// Gets important Mapping.
        /// </summary>
        Dictionary<PermissionModel, string> Mapping { get; }
    }
}
