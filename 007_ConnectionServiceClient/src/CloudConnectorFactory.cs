/*
 * Produces ConnectionClient instances from a fixed set of dependencies captured at construction.
 * Each Build call returns a new client that shares the same configuration, request bindings, token
 * delegate, message builder and licence delegate. The delegates are stored, not called, so their
 * values are read later by the client. Build can throw, because the ConnectionClient constructor
 * rejects a configuration without a ServiceUrl, LicenseKey, Version or https URL.
 */
using System;

namespace ConnectionServiceClient
{
    public class CloudConnectorFactory : ICloudConnectorFactory
    {
        private readonly Configuration _configuration;
        private readonly RequestBindings _requestBindings;
        private readonly System.Func<string> _getConnectionToken;
        private readonly IServerEventMessageBuilder _serverEventMessageBuilder;
        private readonly Func<bool> _isCloudSeriesLicensed;

        public CloudConnectorFactory(Configuration configuration, RequestBindings requestBindings, System.Func<string> getConnectionToken, IServerEventMessageBuilder serverEventMessageBuilder, System.Func<bool> isCloudSeriesLicensed)
        {
            _configuration = configuration;
            _requestBindings = requestBindings;
            _getConnectionToken = getConnectionToken;
            _serverEventMessageBuilder = serverEventMessageBuilder;
            _isCloudSeriesLicensed = isCloudSeriesLicensed;
        }

        public ICloudConnector Build() => new ConnectionClient(_configuration, _requestBindings, _getConnectionToken, _serverEventMessageBuilder, _isCloudSeriesLicensed);
    }
}
