/*
 * Routes remote-control messages from the cloud to a desktop session, after checking that the
 * header's authentication token may control this client. The token store caches each token's
 * outcome. A token already known as allowed is dispatched at once, and one known as denied is
 * dropped. An unknown token goes through an access-rights lookup and a console request, and the
 * result is then stored. Dispatching converts the header's remoteControl object into a console
 * payload for the session. For a Ctrl+Alt+Del special key, it also sends a command over the
 * console channel.
 */
using ApplicationDataDLL;
using GarneRo.Core;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Reflection;
using EduPro.Client.RemoteControl;
using log4net;
using Newtonsoft.Json;

namespace Client.RemoteControl
{
    public class RemoteControlDispatcher : CloudBroadcast.IRoutingToClient
    {
        private readonly RemoteControlSessionRepository _sessionRepository;
        private readonly EdPro.Client.IConsoleChannel _consoleMessenger;
        private readonly ITokenAccessRightsRetriever _accessRightsProvider;
        private readonly IRemoteControlTokenStore _tokenStore;
        /// <summary>
        /// Held as a delegate so the session ids are fetched fresh on every console request, not
        /// once at construction.
        /// </summary>
        private readonly Func<int[]> _taltetraSessionIds;

        public RemoteControlDispatcher(RemoteControlSessionRepository sessionRepository,
            EdPro.Client.IConsoleChannel consoleMessenger,
            CloudBroadcast.ISessionProvider sessionProvider, ITokenAccessRightsRetriever accessRightsProvider,
            IRemoteControlTokenStore tokenStore)
        {
            _sessionRepository = sessionRepository;
            _consoleMessenger = consoleMessenger;
            _taltetraSessionIds = () => sessionProvider.GetAllTaltetraSessionIds().ToArray();
            _accessRightsProvider = accessRightsProvider;
            _tokenStore = tokenStore;
        }

        public void Dispatch(JObject header, byte[] payload)
        {
            // Every failure in parsing, authorisation or dispatch lands in this single catch, is
            // logged as an invalid header, and is then dropped.
            try
            {
                var cloudDispatchHeader = header.ToObject<CloudBroadcast.CloudDispatchHeader>();

                switch (_tokenStore.CurrentStatus(cloudDispatchHeader.AuthenticationToken))
                {
                    case RemoteControlAuthorize.Allowed:
                        Dispatch(header, cloudDispatchHeader);
                        break;
                    case RemoteControlAuthorize.NotAllowed:
                        break;
                    // For an unknown token, each Bind step passes the rights or the header on only
                    // when its check succeeds. Match runs its first handler when any step yields
                    // none, which stores NotAllowed. Otherwise it dispatches and stores Allowed.
                    default:
                        _accessRightsProvider.ReadAccessRights(cloudDispatchHeader.AuthenticationToken)
                            .Bind(IsAllowedToControl)
                            .Bind(rights => IsAllowedAccess(cloudDispatchHeader, rights))
                            .Match(() => StoreToken(cloudDispatchHeader, RemoteControlAuthorize.NotAllowed),
                                cloudHeader =>
                                {
                                    Dispatch(header, cloudHeader);
                                    // The token is stored as Allowed even when no session exists
                                    // for the connection id, because the Option returned by
                                    // Dispatch is not checked.
                                    return StoreToken(cloudDispatchHeader, RemoteControlAuthorize.Allowed);
                                });
                        break;
                }
            }
            catch (Exception)
            {
                Log.ErrorFormat("RemoteControlDispatcher: Invalid header: {0}", header);
            }
        }

        private RemoteControlAuthorize StoreToken(CloudBroadcast.CloudDispatchHeader cloudDispatchHeader, RemoteControlAuthorize remoteControlAuthorize)
        {
            Log.InfoFormat("Storing token for connection ID: '{0}', authorize was: '{1}'", cloudDispatchHeader.Id, remoteControlAuthorize);
            _tokenStore.StoreToken(cloudDispatchHeader.AuthenticationToken, remoteControlAuthorize);
            return remoteControlAuthorize;
        }

        private Option<clsAccessRight2> IsAllowedToControl(clsAccessRight2 rights)
        {
            bool isAllowedToControl = rights.AllowedToControl;
            if (!isAllowedToControl)
                Log.InfoFormat("IsAllowedToControlClient: '{0}'", isAllowedToControl);

            if (!isAllowedToControl)
                return Option.None<clsAccessRight2>();

            return Option.Some(rights);
        }

        private Option<CloudBroadcast.CloudDispatchHeader> IsAllowedAccess(CloudBroadcast.CloudDispatchHeader cloudDispatchHeader, clsAccessRight2 rights)
        {
            // Asks the console, through an ISALLOWEDTOACCESSCLIENT request, whether the entity
            // name in the rights may access this client id.
            var allowedAccess =
                SendRequest(new IsAllowedToAccessClient(cloudDispatchHeader.ClientId, rights.EntityName));

            // Only the exact reply "Allowed" grants access. A missing reply becomes "Unknown" in
            // SendRequest and counts as denied.
            var isAllowedAccessToClient = allowedAccess == "Allowed";
            if (!isAllowedAccessToClient)
                Log.InfoFormat("IsAllowedToAccessClient: {0}", allowedAccess);

            if (!isAllowedAccessToClient)
                return Option.None<CloudBroadcast.CloudDispatchHeader>();

            return Option.Some(cloudDispatchHeader);
        }

        private Option<IDesktopSession> Dispatch(JObject header, CloudBroadcast.CloudDispatchHeader cloudDispatchHeader)
        {
            // A connection id with no registered session returns none, and nothing is sent.
            IDesktopSession session = GetSessionForId(cloudDispatchHeader.Id);
            if (session == null)
            {
                return Option.None<IDesktopSession>();
            }

            var message = ToCloudMessage(header);
            // The remote-control payload goes to the session first, and only then does the
            // Ctrl+Alt+Del check run. So a ctrlaltdel key press can produce both a session message
            // and a console command.
            DispatchRemoteControlMessageIfRequired(message, session);
            DispatchSpecialKeyPressIfRequired(message, cloudDispatchHeader);

            return Option.Some(session);
        }

        private class IsAllowedToAccessClient : ConsoleMessage
        {
            public IsAllowedToAccessClient(string clientId, string username)
                : base(clientId, "ISALLOWEDTOACCESSCLIENT", username)
            { }
        }

        private class CtrlAltDel : ConsoleMessage
        {
            public CtrlAltDel(string clientId) : base(clientId, "CTRLALTDEL", "")
            { }
        }

        private string SendRequest(ConsoleMessage consoleMessage, int timeout = 30000)
        {
            // The default timeout of 30000 is passed to MakeRequest unchanged. A null Data in the
            // reply is replaced by "Unknown".
            return ConsoleChannel
                .MakeRequest(_consoleMessenger, _taltetraSessionIds, consoleMessage,
                    timeout)
                .Data ?? "Unknown";
        }

        private IDesktopSession GetSessionForId(string connectionId)
        {
            IDesktopSession desktopSession;
            _sessionRepository.TryGet(connectionId, out desktopSession);
            return desktopSession;
        }

        private void DispatchSpecialKeyPressIfRequired(CloudRemoteControlMessage message,
            CloudBroadcast.CloudDispatchHeader header)
        {
            // Needs a body with a "type" field, and both string comparisons are case-sensitive.
            if (message.Type == "specialkeypress" && message.Body["type"].Value<string>() == "ctrlaltdel")
            {
                SendCommand(new CtrlAltDel(header.ClientId));
            }
        }

        private void SendCommand(ConsoleMessage message)
        {
            ConsoleChannel.SendCommand(_consoleMessenger, _taltetraSessionIds, message);
        }

        private static void DispatchRemoteControlMessageIfRequired(CloudRemoteControlMessage message,
            IDesktopSession session)
        {
            var payload = CloudMessageConverter.ToConsolePayload(message);
            DispatchMessage(session, payload);
        }

        private static CloudRemoteControlMessage ToCloudMessage(JObject header)
        {
            // A header without a remoteControl property gives null here, and the ToObject call
            // then throws into the outer catch in the public Dispatch.
            return header["remoteControl"].ToObject<CloudRemoteControlMessage>();
        }

        private static void DispatchMessage(IDesktopSession session, byte[] payload)
        {
            // A null payload from the converter is logged as a warning and is not sent.
            if (payload != null)
            {
                session.SendToConsole(payload);
                return;
            }

            Log.WarnFormat("No payload found. Will not dispatch.");
        }

        private static readonly ILog Log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
    }
}
