/*
 * Runs the receive loop for one connection from the local desktop relay. It reads an 8-byte
 * header, then the body, then decodes and dispatches by type, until the stream ends, a length is
 * invalid or an exception occurs, and finally stops the bound session. A ConnectionId message
 * binds the connection to a session registered under that id, performs the native handshake with
 * its AES key, and hands the client to the session. Picture messages go to that session. Before
 * binding, bodies are capped at MaxMessageSize; after binding, larger bodies grow the buffer.
 */
using System;
using log4net;
using static System.Reflection.MethodBase;

namespace EduPro.Client.RemoteControl
{
    public class RemoteControlRelay
    {
        private static readonly ILog Log = LogManager.GetLogger(GetCurrentMethod().DeclaringType);
        public const int MessageHeaderSize = 8;
        private const int MaxMessageSize = 1049856;

        private readonly IRemoteControlClient _client;
        private readonly RemoteControlSessionRepository _sessionRepository;
        private readonly SecretHandshake _handshake;

        private IDesktopSession _desktopSession;
        private byte[] _messageBuffer;

        public RemoteControlRelay(IRemoteControlClient client, RemoteControlSessionRepository sessionRepository,
            SecretHandshake handshake)
        {
            _handshake = handshake;
            _client = client;
            _sessionRepository = sessionRepository;

            _messageBuffer = new byte[MaxMessageSize];
        }

        public void RelayData()
        {
            var port = _client.Port;
            ProcessIncomingMessages();
            Log.InfoFormat("RelayDesktopData: Connection from TCP client port {0} was closed", port);
        }

        public void ProcessIncomingMessages()
        {
            try
            {
                // Each pass reads exactly 8 header bytes; a short read, meaning the stream ended,
                // ends the loop.
                while (_client.ReadFromConsole(MessageHeaderSize, _messageBuffer))
                {
                    var header = RemoteControlMessageDecoder.DecodeHeader(_messageBuffer);

                    // A negative length always stops the loop; the size cap applies only while no
                    // session is bound.
                    if (header.Length < 0 || (_desktopSession == null && header.Length > MaxMessageSize))
                    {
                        Log.WarnFormat("ProcessIncomingMessages: Invalid message length {0} for message type {1}",
                            header.Length, header.Type);
                        break;
                    }

                    // The buffer only grows and each body is read into its start, so bytes past
                    // header.Length may be left over from earlier messages.
                    if (header.Length > _messageBuffer.Length)
                    {
                        _messageBuffer = new byte[header.Length];
                    }

                    if (!_client.ReadFromConsole(header.Length, _messageBuffer))
                    {
                        break;
                    }

                    // The decoded message refers to _messageBuffer itself, so it must be used
                    // before the next read overwrites it.
                    var message = RemoteControlMessageDecoder.DecodeMessage(header, _messageBuffer);

                    switch (header.Type)
                    {
                        case MessageType.PictureData:
                            SendLittlePicture(message);
                            break;
                        case MessageType.ConnectionId:
                            if (string.IsNullOrEmpty(HandleHandShake(message)))
                            {
                                // Returning here leaves the method without calling StopSession;
                                // HandleHandShake has already closed the client.
                                return;
                            }
                            StartSession();
                            break;
                        default:
                            Log.InfoFormat("Unknown command: {0}", header.Type);
                            break;
                    }
                }

                Log.Warn("ProcessIncomingMessages: Stopped receiving messages from console");
            }
            catch (Exception e)
            {
                // Any exception, including one from a closed stream, ends the loop and falls
                // through to StopSession.
                Log.Debug("ProcessIncomingMessages: ", e);
            }

            StopSession();
        }

        private string HandleHandShake(IRemoteControlMessage message)
        {
            // A message that is not a ConnectionId becomes the id "invalid", which is looked up
            // like any other id.
            var id = (message as ConnectionId)?.Id ?? "invalid";

            _sessionRepository.TryGet(id, out _desktopSession);

            if (_desktopSession == null)
            {
                Log.ErrorFormat(
                    "HandleIncomingConnection: Unexpected incoming connection for id: '{0}', no matching decryption key, aborting",
                    id);
                _client.Close();
                return "";
            }

            Log.InfoFormat("HandleIncomingConnection: New TCP client from port {0}. Perform handshake", _client.Port);
            // The handshake runs before the client is added, so the session never holds a client
            // that skipped it.
            _handshake.Shake(_client, _desktopSession);
            Log.InfoFormat("Handshake performed: Add RemoteControlClient to DesktopSession");
            _desktopSession.AddRemoteControlClient(_client) ;
            return id;
        }

        private void StartSession()
        {
        }

        private void SendLittlePicture(IRemoteControlMessage message)
        {
            var littlePicture = message as PictureData;
            // Pictures that arrive before a session is bound are dropped.
            _desktopSession?.SendLittlePicture(littlePicture);
        }

        private void StopSession()
        {
            _desktopSession?.Stop();
            // With no bound session this passes null, which the repository's dictionary rejects;
            // Remove catches that and logs it.
            _sessionRepository.Remove(_desktopSession?.ConnectionId);
            _desktopSession = null;
        }
    }
}
