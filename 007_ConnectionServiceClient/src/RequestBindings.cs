/*
 * Collects request handlers keyed by request name, then attaches them to a SignalR hub proxy and
 * tracks the subscriptions so they can be released. Handlers are added first, either one at a time
 * through the On overloads or in bulk from a controller's routes, and each registration is also
 * recorded with the bound-routes service. Bind later runs every stored binding function against a
 * proxy and keeps the returned subscriptions. When a request arrives, the handler builds an
 * executor for it and runs the work, waiting for it only in synchronous mode. Dispose drops the
 * subscriptions but keeps the bindings, so Bind can be called again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Threading.Tasks;
using ConnectionServiceClient.Requests;
using ConnectionServiceClient.Services;
using GarneRo.Core.Extensions;
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ConnectionServiceClient
{
    public class RequestBindings : IDisposable, IRequestBindings
    {
        private static readonly ILog Log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        /// <summary>
        /// Chooses whether each incoming request handler blocks until its execution task finishes
        /// (Synchronous) or returns immediately (Asynchronous, the default).
        /// </summary>
        public enum Synchronization
        {
            Asynchronous,

            Synchronous
        }

        /// <summary>
        /// Binding definitions that survive Bind and Dispose; entries leave only through
        /// ReleaseBinding.
        /// </summary>
        private readonly List<Binding> _bindings = new List<Binding>();

        /// <summary>
        /// Live proxy subscriptions keyed by request name; a repeated request name overwrites the
        /// earlier entry during Bind.
        /// </summary>
        private readonly Dictionary<string, IDisposable> _disposableActions = new Dictionary<string, IDisposable>();

        private readonly Synchronization _synchronization;

        private readonly IUserAccessTokenService _userAccessTokenService;
        private readonly IConsoleGateKeeper _consoleGateKeeper;
        private readonly IBoundRoutesService _boundRoutes;
        private readonly RequestContextBuilder _requestContextBuilder;
        private readonly Configuration _configuration;

        private IHubProxyWrapper _boundProxy;

        /// <summary>
        /// Set by Bind and read by handlers only when a request arrives, so they use whichever
        /// connection was bound last.
        /// </summary>
        private IHubConnectionWrapper _connection;

        public RequestBindings(IUserAccessTokenService userAccessTokenService, IConsoleGateKeeper consoleGateKeeper, IBoundRoutesService boundRoutes, RequestContextBuilder requestContextBuilder,
            Configuration configuration, Synchronization schronization = Synchronization.Asynchronous)
        {
            _configuration = configuration;
            _userAccessTokenService = userAccessTokenService;
            _consoleGateKeeper = consoleGateKeeper;
            _boundRoutes = boundRoutes;
            _requestContextBuilder = requestContextBuilder;
            _synchronization = schronization;
        }

        public int Count => _bindings.Count;

        /// <summary>
        /// Passes the controller's routes through the authorization, logging and heartbeat stages
        /// in that order. It then registers each result with On, which as a Func&lt;JObject,
        /// JObject&gt; selects the generic overload with T as JObject.
        /// </summary>
        public IRequestBindings ImportRoutes(object controller)
        {
            var bindings = new RouteBuilder(_requestContextBuilder).BuildAllRoutes(controller);

            bindings = new AuthorizationCheck(_userAccessTokenService, _consoleGateKeeper).AddAuthorizationIfRequired(bindings).ToArray();

            bindings = new RouteLogger().AddLogging(bindings).ToArray();
            bindings = new HeartbeatProdder().AddProdder(bindings).ToArray();

            foreach (var bind in bindings)
                On(bind.RouteName, bind.Function);

            return this;
        }

        public IRequestBindings On(string request, Action action)
        {
            // Only stores a closure here; the proxy subscription is made later, when Bind runs it.
            AddNewBinding(request, proxy =>
                proxy.On<Guid>(request, guid =>
                {
                    var execution = 
                        proxy.BuildExecutor(request, guid, _connection, _configuration.ServiceUrl).Execute(action);
                    SynchronizeExecutionIfRequired(execution);
                }));
            return this;
        }

        public IRequestBindings On<T>(string request, Action<T> action)
        {
            AddNewBinding(request, proxy =>
                proxy.On<Guid, T>(request, (guid, t) =>
                {
                    var execution =
                        proxy.BuildExecutor(request, guid, _connection, _configuration.ServiceUrl).Execute(() => action(t));
                    SynchronizeExecutionIfRequired(execution);
                }));
            return this;
        }

        public IRequestBindings On(string request, Func<JObject> function)
        {
            AddNewBinding(request, proxy =>
                proxy.On<Guid>(request, guid =>
                {
                    var execution = 
                        proxy.BuildExecutor(request, guid, _connection, _configuration.ServiceUrl).Execute(function);
                    SynchronizeExecutionIfRequired(execution);
                }));
            return this;
        }

        public IRequestBindings On<T>(string request, Func<T, JObject> function)
        {
            AddNewBinding(request, proxy =>
                proxy.On<Guid, T>(request, (guid, t) =>
                {
                    var execution = 
                        proxy.BuildExecutor(request, guid, _connection, _configuration.ServiceUrl).Execute(() => function(t));
                    SynchronizeExecutionIfRequired(execution);
                }));
            return this;
        }

        public RequestBindings OnWithNoResponse<T>(string request, Action<T> function)
        {
            AddNewBinding(request, proxy =>
                proxy.On<Guid, T>(request, (guid, t) =>
                {
                    var execution =
                        proxy.BuildExecutor(request, guid, _connection, _configuration.ServiceUrl).ExecuteWithoutResponse(() => function(t));
                    SynchronizeExecutionIfRequired(execution);
                }));
            return this;
        }

        private void SynchronizeExecutionIfRequired(Task execution)
        {
            // In synchronous mode Wait blocks the SignalR callback until the request's execution
            // task finishes.
            if( _synchronization == Synchronization.Synchronous )
                execution.Wait();
        }

        public void Bind(IHubProxyWrapper proxy, IHubConnectionWrapper connection)
        {
            // Reference comparison: binding the same proxy again is ignored, but a different proxy
            // gets every binding subscribed again.
            if (_boundProxy == proxy)
            {
                Log.Warn("Attempting to bind functions to proxy twice. Second attempt ignored.");
                return;
            }

            foreach (var binding in _bindings)
            {
                var disposable = binding.BindingFunction(proxy);
                _disposableActions[binding.Request] = disposable;
            }
            _boundProxy = proxy;
            _connection = connection;

            Log.ErrorFormat("DisposableBindings {0}", _disposableActions.Count);
        }

        /// <summary>
        /// Disposes every subscription and clears the bound proxy so a later Bind with the same
        /// proxy is not ignored.
        /// </summary>
        public void Dispose()
        {
            foreach (var disposableAction in _disposableActions)
                disposableAction.Value.Dispose();

            _disposableActions.Clear();
            _boundProxy = null;
        }

        /// <summary>
        /// Removes one request completely: unregisters the route, disposes and forgets its
        /// subscription, and deletes its binding so a later Bind does not restore it.
        /// </summary>
        public void ReleaseBinding(string request)
        {
            _boundRoutes.ReleaseRoute(request);
            _disposableActions.Where(da => da.Key == request).ForEach(da => da.Value.Dispose());

            // The matches are copied with ToList before removal because the dictionary cannot be
            // modified while it is being enumerated.
            _disposableActions.Where(da => da.Key == request).ToList().ForEach(pair =>
            {
                _disposableActions.Remove(pair.Key);
            });

            _bindings.RemoveAll(b => b.Request == request);
            
        }

        private void AddNewBinding(string request, Func<IHubProxyWrapper, IDisposable> bindingFunction)
        {
            _boundRoutes.RegisterRoute(request);
            _bindings.Add(new Binding { Request = request, BindingFunction = bindingFunction });
        }
    }
}
