/*
 * Processes raw text from the server for one connection. `HandleMessage` takes the command name
 * from the text and passes the whole raw message either to a local handler (the CHALLENGE_L2 and
 * SERVER_AUTH_L2 handshake, ECHO, ANNOUNCE, PINGROUPREANNOUNCE) or, for any other name, through
 * the converter to the client. The handshake continues the AUTHENTICATE_L2 step that
 * `ProxyMessageHandler` sends: the server's challenge is answered with a hash built from the
 * connection's salt and pre-shared data. A successful SERVER_AUTH_L2 then triggers an announce and
 * tells the client it is connected. Any format error during the handshake or in ANNOUNCE closes
 * the connection.
 */
using Microsoft.Extensions.Logging;
using System.Text.Json;
using WebsocketProxy.Comms.ChromeOSClient;
using WebsocketProxy.Comms.Connections;
using WebsocketProxy.Comms.MessageConversion;
using WebsocketProxy.Comms.MessagePayloads;
using WebsocketProxy.Cryptography;
using WebsocketProxy.Utilities.PreSharedData;

namespace WebsocketProxy.Comms.MessageHandlers.Server;

public class ServerMessageHandler : IServerMessageHandler
{
    private readonly ILogger<ServerMessageHandler> _logger;
    private readonly IConnection _connection;
    private readonly ICryptographicFunctions _cryptographicFunctions;
    private readonly IPreSharedDataProvider _preSharedDataProvider;
    private readonly IMessageConverter _messageConverter;
    private readonly Dictionary<string, Action<string>> _messageHandlers;
    /// <summary>
    /// These sync notices are dropped while the client connection reports busy; every other command
    /// is forwarded regardless of load.
    /// </summary>
    private readonly List<string> _lowPriorityMessages =
        [
            "MANAGEDPOLICIESOUTOFSYNC",
            "SETTINGSOUTOFSYNC",
            "POLICIESOUTOFSYNC",
            "GROUPSOUTOFSYNC"
        ];

    public ServerMessageHandler(
        ILogger<ServerMessageHandler> logger,
        IConnection connection,
        ICryptographicFunctions cryptographicFunctions,
        IPreSharedDataProvider preSharedDataProvider,
        IMessageConverter messageConverter)
    {
        _logger = logger;
        _connection = connection;
        _cryptographicFunctions = cryptographicFunctions;
        _preSharedDataProvider = preSharedDataProvider;
        _messageConverter = messageConverter;
        // Names found here are handled locally and never reach the converter. Each handler
        // receives the full raw message, prefix included, and not only the parsed name.
        _messageHandlers = new()
        {
            { "CHALLENGE_L2", HandleChallengeL2 },
            { "SERVER_AUTH_L2", HandleServerAuthL2 },
            { "ECHO", HandleEcho },
            { "ANNOUNCE", HandleAnnounce },
            { "PINGROUPREANNOUNCE", HandlePinGroupReannounce }
        };
    }

    public void HandleMessage(string message)
    {
        string[] messageParts = ParseMessage(message);
        if (messageParts.Length == 0)
        {
            _logger.LogWarning("Failed to parse message");
            return;
        }

        string messageName = messageParts[0];
        if (_messageHandlers.ContainsKey(messageName))
        {
            // The raw text is passed on, so each handler does its own splitting of the message.
            _messageHandlers[messageName].Invoke(message);
        }
        else
        {
            ForwardMessageToClient(messageName, message);
        }
    }

    #region ForwardingStuffToClient

    private void ForwardMessageToClient(string messageName, string message)
    {
        // The busy check runs before conversion, so a dropped low-priority message costs no
        // conversion work.
        if (_lowPriorityMessages.Contains(messageName) && _connection.ClientConnection.Busy())
        {
            _logger.LogWarning("Not forwarding message to busy Client {0}: {1}", _connection.RemoteEndpoint, messageName);
            return;
        }

        string? convertedMessage = null;
        try
        {
            // Both an unknown command, which the converter reports with `ArgumentException`, and
            // any converter failure end here: the message is logged and dropped.
            convertedMessage = _messageConverter.Convert(messageName, message);
        }
        catch (Exception)
        {
            _logger.LogWarning("Unable to forward message to Client {0}: {1}", _connection.RemoteEndpoint, messageName);
            return;
        }

        _logger.LogInformation("Forwarding message to Client {0}: {1} Size:{2}",
               _connection.RemoteEndpoint,
               messageName,
               convertedMessage.Length);
        _connection.SendToClient(convertedMessage);
    }

    private void SendMessageToClient(string messageName, string message)
    {
        Message msg = new(messageName, message, false);
        string json = JsonSerializer.Serialize(msg);

        _logger.LogInformation(
            "Sending message to Client {0}: {1} Size:{2}",
            _connection.RemoteEndpoint,
            messageName,
            json.Length);
        _connection.ClientConnection.Send(json);
    }

    #endregion
    #region MessageHandlers

    private void HandleEcho(string message)
    {
        string[] parts = message.Split('\u0002');
        if (parts.Length < 2)
        {
            _logger.LogWarning("Received invalid ECHO message: Incorrect format.");
            return;
        }
        string messageWithHeaders = parts[0];
        string messageContents = parts[1];

        string[] headers = messageWithHeaders.Split('\u0001');
        if (headers.Length < 5)
        {
            _logger.LogWarning("Received invalid ECHO message: Incorrect format.");
            return;
        }
        string command = headers[3];
        string messageClientId = headers[4];

        string forwardMessage = command + '\u0001' + messageClientId + '\u0002' + messageContents;
        ForwardMessageToClient(command, forwardMessage);
    }

    private void HandleChallengeL2(string message)
    {
        byte[]? key = _connection.ServerConnection.Salt;

        string[] parts = message.Split(new char[] { '|', '\u0002' });

        if (parts.Length < 3)
        {
            _logger.LogError("Received invalid CHALLENGE_L2 message: Incorrect format.");
            _connection.Close();
            return;
        }

        if (parts[1] != "CHALLENGE_L2")
        {
            _logger.LogError("Unexpected message in the handshake routine. Disconnecting.");
            _connection.Close();
            return;
        }

        if (parts[2].Length != 128)
        {
            _logger.LogError("Received invalid CHALLENGE_L2 message: Incorrect length.");
            _connection.Close();
            return;
        }

        // A null salt means no AUTHENTICATE_L2 was sent on this connection, so a challenge
        // arriving now is out of order.
        if (key == null)
        {
            _logger.LogError("Received CHALLENGE_L2 message before sending AUTHENTICATE_L2 message.");
            _connection.Close();
            return;
        }

        // The lookup key is the hash of salt bytes followed by nonce bytes, in that order. The
        // nonce is hashed as its ASCII text.
        byte[] nonce = System.Text.Encoding.ASCII.GetBytes(parts[2]);
        byte[] keyAndNonce = new byte[nonce.Length + key.Length];
        key.CopyTo(keyAndNonce, 0);
        nonce.CopyTo(keyAndNonce, key.Length);
        byte[] nonceHash = _cryptographicFunctions.Hash(keyAndNonce);

        byte[] preSharedData = _preSharedDataProvider.GetPreSharedData(nonceHash);
        byte[] andFF = System.Text.Encoding.ASCII.GetBytes("753f");
        // The buffer is laid out as nonce, then pre-shared data, then the ASCII bytes of "753f",
        // then the salt. Changing this order changes the response.
        byte[] hashData = new byte[nonce.Length + preSharedData.Length + andFF.Length + key.Length];

        nonce.CopyTo(hashData, 0);
        preSharedData.CopyTo(hashData, nonce.Length);
        andFF.CopyTo(hashData, nonce.Length + preSharedData.Length);
        key.CopyTo(hashData, nonce.Length + preSharedData.Length + andFF.Length);

        // The loop runs for i = 0 through 1000, which hashes the buffer 1001 times, each pass
        // feeding the previous digest back in.
        for(int i = 0; i <= 1000; i++)
        {
            hashData = _cryptographicFunctions.Hash(hashData);
        }

        // `BitConverter.ToString` gives text like "AB-CD-…". Removing the dashes and lowercasing
        // yields plain lowercase hex such as "abcd…".
        string text = "RESPONSE_L2\x02" + BitConverter.ToString(hashData).Replace("-", "").ToLower();
        _connection.SendToServer(text);
    }

    private void HandleServerAuthL2(string message)
    {
        // Only this exact text is accepted, and any other reply ends the connection.
        if (message != "-1|SERVER_AUTH_L2\x02OK")
        {
            _logger.LogError("Received invalid SERVER_AUTH_L2 message: Incorrect format.");
            _connection.Close();
            return;
        }

        string text = "CLIENT_AUTH_L2\x02OK";
        _connection.SendToServer(text);
        // The order matters: the server is sent CLIENT_AUTH_L2 first, then the announce, and only
        // after that is the client told ConnectedToServer.
        Announce("becoming workstation");

        Message msg = new("ConnectedToServer", "", true);
        string json= JsonSerializer.Serialize(msg);
        _connection.ClientConnection.Send(json);
    }

    private void HandlePinGroupReannounce(string message)
    {
        string[] messageParts = message.Split('\u0002');
        string userInfoJson = messageParts[^1];
        string[] userInfo = userInfoJson.Split('\u0001');
        string newUser = userInfo[0];

        if (_connection.ClientInformation != null)
        {
            _connection.ClientInformation.User = newUser;
        }
        Announce("Pin group reannounce");
    }

    private void Announce(string reason)
    {
        string domainJoined = "11";
        if (_connection.ClientInformation?.OS == "ChromeOS")
        {
            domainJoined = "11";
        }

        // Without client information, every field concatenates as an empty string, and the extra
        // data serializes with an empty PublicIP.
        string extraData = JsonSerializer.Serialize(new ExtraData(_connection.ClientInformation?.PublicIP ?? ""));

        string text =
            "" + _connection.ClientInformation?.Host + "\u0003"
            + _connection.ClientInformation?.User + "\u0003"
            + _connection.ClientInformation?.FullName + ""
            + domainJoined + "" +
            _connection.ClientInformation?.Version + "\u0003" +
            _connection.ClientInformation?.LoginTime + "" +
            _connection.ClientInformation?.Version + "\u00034.7.3132.0\u0003" +
            _connection.ClientInformation?.Host + "\u0003" +
            _connection.ClientInformation?.DomainName + "\u0003" +
            _connection.ClientInformation?.DomainName + "\u0003" +
            reason + "\u0003" +
            extraData;
        _connection.SendToServer(text);
    }

    private void HandleAnnounce(string message)
    {
        if (message.Contains('\u0003')) // NOT a valid ANNOUNCE Message. Return.
        {
            return;
        }

        string[] announceParts = message.Split('\u0001', '\u0002');
        // Needs a fourth field that parses as an integer. That value becomes the connection's
        // `ClientId`, which later goes into every ECHO frame this connection sends.
        if (announceParts.Length > 3 && int.TryParse(announceParts[3], out int permanentClientID))
        {
            _connection.ClientId = permanentClientID;
            string json = JsonSerializer.Serialize(new AnnounceMessage(permanentClientID));
            SendMessageToClient("ANNOUNCE", json);
        }
        else
        {
            _logger.LogError("Received invalid ANNOUNCE message: Incorrect format.");
            _connection.Close();
        }
    }

    #endregion
    #region UtilityFunctions

    private string[] ParseMessage(string message)
    {
        string messageName = GetMessageName(message);
        return [messageName];
    }

    private string GetMessageName(string message)
    {
        int consoleIdEndPosition = message.IndexOf('|');
        string sanitizedMessage = message[(consoleIdEndPosition + 1)..];

        int commandTerminatorIndex = -1;
        int secondCommandTerminatorIndex = sanitizedMessage.IndexOf((char)0x02);
        int firstCommandTerminatorIndex = sanitizedMessage.IndexOf((char)0x01);

        if (firstCommandTerminatorIndex == -1 && secondCommandTerminatorIndex != -1)
        {
            commandTerminatorIndex = secondCommandTerminatorIndex;
        }
        else if (firstCommandTerminatorIndex != -1 && secondCommandTerminatorIndex == -1)
        {
            commandTerminatorIndex = firstCommandTerminatorIndex;
        }
        else if (firstCommandTerminatorIndex != -1 && secondCommandTerminatorIndex != -1)
        {
            commandTerminatorIndex = firstCommandTerminatorIndex < secondCommandTerminatorIndex
                ? firstCommandTerminatorIndex
                : secondCommandTerminatorIndex;
        }

        if (commandTerminatorIndex == -1)
        {
            return sanitizedMessage;
        }

        return sanitizedMessage[..commandTerminatorIndex];
    }

    #endregion

    private class ExtraData(string publicIP)
    {
        public string PublicIP { get; } = publicIP;
    }
}
