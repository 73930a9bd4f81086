/*
 * Creates clsAccessRight2 instances bound to the shared application data. A caller-supplied
 * callback configures each new instance before it is returned.
 */
using System;
using ApplicationDataDLL;

namespace ConnectionServiceClient.Receivers
{
    public class AccessRightsFactory : IAccessRightsFactory
    {
        private clsApplicationData ApplicationData { get; }

        public AccessRightsFactory(clsApplicationData applicationData)
        {
            ApplicationData = applicationData;
        }

        public clsAccessRight2 Create(Action<clsAccessRight2> initialiser) => Initialise(NewAccessRight(), initialiser);

        private clsAccessRight2 NewAccessRight()
        {
            // The property goes into a local because a property can't be passed by ref. Any
            // reassignment by the constructor reaches only the local, never the stored property.
            var applicationData = ApplicationData;
            return new clsAccessRight2(ref applicationData, true);
        }

        private static clsAccessRight2 Initialise(clsAccessRight2 rights, Action<clsAccessRight2> initialiser)
        {
            initialiser(rights);
            return rights;
        }
    }
}
