/*
 * Adapts a Unity container to Web API's dependency resolver, so controllers with constructor
 * parameters get their services from the container.
 */
using System;
using Unity;
using System.Collections.Generic;
using System.Web.Http.Dependencies;

namespace Web
{
    public class UnityResolver : IDependencyResolver
    {
        protected IUnityContainer Container;

        public UnityResolver(IUnityContainer container)
        {
            if (container == null) throw new ArgumentNullException(nameof(container));
            Container = container;
        }

        public object GetService(Type serviceType)
        {
            try
            {
                // A resolution failure returns null, which Web API takes as a cue to use its own
                // default creation for that type.
                return Container.Resolve(serviceType);
            }
            catch (ResolutionFailedException)
            {
                return null;
            }
        }

        public IEnumerable<object> GetServices(Type serviceType)
        {
            try
            {
                // A type that cannot be resolved gives an empty list instead of an exception.
                return Container.ResolveAll(serviceType);
            }
            catch (ResolutionFailedException)
            {
                return new List<object>();
            }
        }

        public IDependencyScope BeginScope()
        {
            // Each request scope gets a child container, so disposing the scope disposes that
            // child.
            return new UnityResolver(Container.CreateChildContainer());
        }

        public void Dispose()
        {
            Dispose(disposing: true);
        }

        protected virtual void Dispose(bool disposing)
        {
            Container.Dispose();
        }

    }
}
