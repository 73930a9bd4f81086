using System;
using ApplicationDataDLL;

namespace ConnectionServiceClient.Receivers
{
    /// <summary>
    /// Read only processing of Access Rights acknowledging permissions of the users.
    /// </summary>
    public interface IAccessRightsFactory
    {
        /// <summary>
        /// Create a new Access Right Instance
        /// </summary>
        /// <param name="initialiser">The initialisation procedure that will inject properties into the Access Right Object</param>
        /// <returns>The Access Right Instance</returns>
        /// <remarks>
        /// This may be mocked in order to assert that certain properties were indeed set on the object.
        /// </remarks>
        clsAccessRight2 Create(Action<clsAccessRight2> initialiser);
    }
}
