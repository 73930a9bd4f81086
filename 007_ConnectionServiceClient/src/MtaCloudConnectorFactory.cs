/*
 * Builds MtaCloudConnector instances from ten dependencies captured at construction, passing them
 * in the same order on every Build call. Each call yields a new connector, but all connectors
 * share the same configuration, token service, gatekeeper, request context builder, application
 * data, access rights and token delegate. The controller and route-binding lists are held by
 * reference, not copied. Entries added to or removed from them after the factory is built are
 * therefore seen by connectors built later, and by any earlier connector that still holds the same
 * lists.
 */
using System;
using System.Collections.Generic;
using ApplicationDataDLL;
using ConnectionServiceClient.Services;

namespace ConnectionServiceClient
{
    public class MtaCloudConnectorFactory : ICloudConnectorFactory
    {
        private readonly Configuration _configuration;
        private readonly IUserAccessTokenService _userAccessTokenService;
        private readonly IConsoleGateKeeper _consoleGateKeeper;
        private readonly RequestContextBuilder _requestContextBuilder;
        private readonly List<object> _controllers;
        private readonly List<RouteBinding> _routeBindings;
        private readonly IBoundRoutesService _boundRoutesService;
        private readonly clsApplicationData _applicationData;
        private readonly IClsConsoleAccessRights _consoleAccessRights;
        private readonly Func<string> _tokenProvider;

        public MtaCloudConnectorFactory(Configuration configuration, IUserAccessTokenService userAccessTokenService, IConsoleGateKeeper consoleGateKeeper, RequestContextBuilder requestContextBuilder, List<object> controllers, List<RouteBinding> routeBindings, IBoundRoutesService boundRoutesService, clsApplicationData applicationData, IClsConsoleAccessRights consoleAccessRights, Func<string> tokenProvider)
        {
            _configuration = configuration;
            _userAccessTokenService = userAccessTokenService;
            _consoleGateKeeper = consoleGateKeeper;
            _requestContextBuilder = requestContextBuilder;
            _controllers = controllers;
            _routeBindings = routeBindings;
            _boundRoutesService = boundRoutesService;
            _applicationData = applicationData;
            _consoleAccessRights = consoleAccessRights;
            _tokenProvider = tokenProvider;
        }

        /// <summary>
        /// No validation happens here, so any failure from missing dependencies appears only inside
        /// the connector being constructed.
        /// </summary>
        public ICloudConnector Build() =>
            new MtaCloudConnector(_configuration, _userAccessTokenService, _consoleGateKeeper, _requestContextBuilder, _controllers, _routeBindings, _boundRoutesService, _applicationData, _consoleAccessRights, _tokenProvider);
    }
}
