using Newtonsoft.Json.Linq;

namespace ConnectionServiceClient
{
    /// <summary>
    /// Stores bindings to actions and functions that correspond to requests received from the server.
    /// </summary>
    public interface IRequestBindings
    {
        /// <summary>
        /// Import Request Routes from the Request Handler Controller, provide an object instance specifically.
        /// </summary>
        /// <param name="controller">The request handler controller to import the routes from.</param>
        /// <returns>This to enable fluent usage of this method.</returns>
        IRequestBindings ImportRoutes(object controller);

        /// <summary>
        /// Binds an action to a request. That action takes no parameters.
        /// </summary>
        /// <param name="request">The incoming request name.</param>
        /// <param name="action">The action to execute.</param>
        /// <returns>This to enable fluent usage of this method.</returns>
        IRequestBindings On(string request, System.Action action);

        /// <summary>
        /// Binds a method to a request. That action takes one parameter, typically assumed to be the request parameters as a Json Object.
        /// </summary>
        /// <typeparam name="T">The type the incoming parameter resembles. This will be deserialised.</typeparam>
        /// <param name="request">The incoming request name.</param>
        /// <param name="action">The action to execute.</param>
        /// <returns>This to enable fluent usage of this method.</returns>
        IRequestBindings On<T>(string request, System.Action<T> action);

        /// <summary>
        /// Binds a function to a request, that function takes no parameters but is expected to return a non-null response object, that will be sent as a response message to the server.
        /// </summary>
        /// <param name="request">The incoming request name.</param>
        /// <param name="function">The function to execute, which returns a non-null Json Object to send back as a response.</param>
        /// <returns>This to enable fluent usage of this method.</returns>
        IRequestBindings On(string request, System.Func<JObject> function);

        /// <summary>
        /// Binds a function to a request, that function takes one parameter and is expected to return a non-null response object, that will be sent as a response message to the server.
        /// </summary>
        /// <typeparam name="T">The type the incoming parameter resembles. This will be deserialised.</typeparam>
        /// <param name="request">The incoming request name.</param>
        /// <param name="function">The function to execute, which returns a non-null Json Object to send back as a response.</param>
        /// <returns>This to enable fluent usage of this method.</returns>
        IRequestBindings On<T>(string request, System.Func<T, JObject> function);

        /// <summary>
        /// Release binding in order to allow a new service to take ownership of the binding in question.
        /// </summary>
        /// <param name="request">The request to release the binding for.</param>
        void ReleaseBinding(string request);
    }
}
