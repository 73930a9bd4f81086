using System.Collections.Generic;
using ApplicationDataDLL;
using Taltetra.Service.Roles.Models;
using Taltetra.Service.Users.Models;

namespace ConnectionServiceClient.Receivers
{
    /// <summary>
    /// Maps <see cref="PermissionModel"/> to <see cref="clsAccessRight2"/> values.
    /// Since there is unfortunately no direct relationship it is achieved through a special mapping process and special mappings.
    /// </summary>
    public interface IPermissionsToAccessRightActionsMapper
    {
        /// <summary>
        /// Convert the server permissions model hierarchy to convert it to a <see cref="clsAccessRight2"/>.
        /// </summary>
        /// <param name="rights">The object to convert the user to.</param>
        /// <param name="userModel">The user model to extract the mapping from.</param>
        /// <param name="stateRoles">The set of roles to search.</param>
        /// <remarks>
        /// <para>
        /// This method automatically constructs the dictionaries for quick translation from a permission id to an Access Right2 Property.
        /// </para>
        /// </remarks>
        void ApplyPermissions(clsAccessRight2 rights, UserModel userModel, Dictionary<string, RoleModel> stateRoles);
    }
}
