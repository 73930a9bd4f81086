// Stands in for the actors of the maker's cloud device SDK (Taltetra.Device.Client.Actors): parts that the host
// starts and hands the device's incoming requests and cloud state to.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json.Linq;
using Taltetra.Device.Client.Models;

namespace Taltetra.Device.Client.Actors
{
    public interface IActor
    {
        string Name { get; }
        Task Start();
    }

    /// <summary>An actor that answers the legacy (connection service) requests sent to the device.</summary>
    public interface IUseLegacyRequests
    {
        Task Initialise(IDeviceIdentity deviceIdentity, ILegacyDeviceApiClient legacyApi, ILegacyRequestClient eventsApiClient);
    }

    public interface IPermissionsStateReceiver
    {
        void PermissionsChanged(PermissionsState state);
        void PermissionsMappingChanged(Dictionary<string, string> mapping);
    }

    public interface IProcessQueueWatchDogFactory
    {
        /// <summary>Watches one piece of queued work; disposing it ends the watch.</summary>
        IDisposable Watch(string work);
    }

    /// <summary>Logs work of an actor's queue that took longer than a minute.</summary>
    public class ProcessQueueWatchDogFactory : IProcessQueueWatchDogFactory
    {
        private readonly ILogger<ProcessQueueWatchDogFactory> _logger;

        public ProcessQueueWatchDogFactory(ILogger<ProcessQueueWatchDogFactory> logger) => _logger = logger;

        public IDisposable Watch(string work) => new WatchDog(work, _logger);

        private class WatchDog : IDisposable
        {
            private readonly string _work;
            private readonly ILogger _logger;
            private readonly Stopwatch _time = Stopwatch.StartNew();

            public WatchDog(string work, ILogger logger)
            {
                _work = work;
                _logger = logger;
            }

            public void Dispose()
            {
                if (_time.Elapsed > TimeSpan.FromMinutes(1))
                    _logger.LogWarning($"{_work} took {_time.Elapsed}");
            }
        }
    }

    /// <summary>Hands the permissions state and mapping that the cloud sends to the receiver, one at a time.</summary>
    public class PermissionsStateActor : IActor, IReceiveDeviceMessages
    {
        private readonly IPermissionsStateReceiver _receiver;
        private readonly IProcessQueueWatchDogFactory _watchDogFactory;
        private readonly ILogger<PermissionsStateActor> _logger;
        private readonly object _queue = new object();

        public PermissionsStateActor(IPermissionsStateReceiver receiver, IProcessQueueWatchDogFactory watchDogFactory,
            ILogger<PermissionsStateActor> logger)
        {
            _receiver = receiver;
            _watchDogFactory = watchDogFactory;
            _logger = logger;
        }

        public string Name => "Permissions State Actor";

        public Task Start() => Task.CompletedTask;

        void IReceiveDeviceMessages.Receive(JObject message)
        {
            var type = (string)message["type"];
            lock (_queue)
                using (_watchDogFactory.Watch(type))
                {
                    try
                    {
                        if (type == "permissionsState")
                            _receiver.PermissionsChanged(message["state"].ToObject<PermissionsState>());
                        else if (type == "permissionsMapping")
                            _receiver.PermissionsMappingChanged(message["mapping"].ToObject<Dictionary<string, string>>());
                    }
                    catch (Exception e)
                    {
                        _logger.LogError($"{type} could not be applied: {e}");
                    }
                }
        }
    }
}
