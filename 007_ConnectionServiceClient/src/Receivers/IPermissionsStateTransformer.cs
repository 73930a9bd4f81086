using System.Collections.Generic;
using ApplicationDataDLL;
using Taltetra.Device.Client.Models;

namespace ConnectionServiceClient.Receivers
{
    /// <summary>
    /// Transforms state objects received from the cloud and transforms them into a list of <see cref="clsAccessRight2"/>.
    /// </summary>
    /// <remarks>
    /// These objects are used to determine who gets to do what with the Cloud in the Client Application.
    /// </remarks>
    public interface IPermissionsStateTransformer
    {
        /// <summary>
        /// Transform the State for each user into a list of <see cref="clsAccessRight2"/> Objects.
        /// </summary>
        /// <param name="state">The state object containing all the permission states of users.</param>
        /// <returns>The Access Rights of users.</returns>
        IEnumerable<clsAccessRight2> Transform(PermissionsState state);
    }
}
