// Stands in for Owin's IAppBuilder (package Owin, not served): the pipeline a Startup class fills.
// Here a middleware is a DelegatingHandler and the last one used is the terminal handler (Web API's HttpServer).
using System.Collections.Generic;

namespace Owin
{
    public interface IAppBuilder
    {
        IDictionary<string, object> Properties { get; }

        IAppBuilder Use(object middleware, params object[] args);
    }
}
