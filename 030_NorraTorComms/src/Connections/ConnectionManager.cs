/*
 * Bridges one WebSocket client and a console proxy. JSON commands from the client either open a
 * console connection or push a thumbnail to it. Binary packets from the console are routed by
 * their type field and relayed back to the client as screen frames, mouse events or key events.
 * Console packets carry a 32-bit type at byte offset 4, followed by 16-bit fields from offset 8.
 * State kept across packets is the bitmap assembler, the time the last frame was sent, and whether
 * shift is held; closing the client connection stops the console manager.
 */
using NorraTor.Comms.Connections.Client;
using NorraTor.Comms.Connections.Console;
using NorraTor.Comms.Messages;
using NorraTor.Comms.Messages.DTOs;
using NorraTor.Comms.Messages.Enums;
using NorraTor.Comms.Messages.Payloads;
using Microsoft.Extensions.Logging;
using System;
using System.Net.WebSockets;
using System.Text.Json;

namespace NorraTor.Comms.Connections
{
    internal class ConnectionManager
    {
        private readonly ILogger _logger;
        private readonly ClientConnection _clientConnection;
        private readonly ConsoleProxyConnectionManager _consoleConnectionManager;

        /// <summary>
        /// Created on the first picture packet and reused afterwards, so picture data accumulates
        /// across packets until a frame is requested.
        /// </summary>
        private BitmapAssembler _bitmapAssembler;

        public ClientConnection ClientConnection => _clientConnection;

        /// <summary>
        /// Kept between keyboard packets: a shift press sets it and a shift release clears it. It
        /// chooses between the shifted symbol table and the lowercased translation.
        /// </summary>
        private bool shiftPressed = false;
        /// <summary>
        /// MinValue guarantees that the first picture packet passes the one-second throttle.
        /// </summary>
        private DateTime _lastScreenshotSentTime = DateTime.MinValue;
        /// <summary>
        /// Counts ConnectToConsole commands, used only in the log line.
        /// </summary>
        private int count = 0;

        internal ConnectionManager(ILogger<ConnectionManager> logger, ClientConnection clientConnection, ConsoleProxyConnectionManager consoleConnectionManager)
        {
            _logger = logger;
            _clientConnection = clientConnection;
            _consoleConnectionManager = consoleConnectionManager;

            // Handlers are attached before listening starts, so no message or close event can
            // arrive unobserved.
            _clientConnection.MessageReceived += OnClientMessageReceived;
            _clientConnection.ConnectionClosed += OnClientConnectionClosed;

            _consoleConnectionManager.dataReceived += ConsoleMessageReceived;

            // Starts the receive loop. The constructor does not wait for it to finish; the loop
            // keeps running until the client connection closes.
            _clientConnection.ListenForMessages();
        }

        private void OnClientConnectionClosed(object sender, string reason)
        {
            _logger.LogInformation("Client connection closed: " + reason);
            // Once the client is gone, the console side is stopped too, so a console link does not
            // outlive its client.
            _consoleConnectionManager.Stop();
        }

        private void OnClientMessageReceived(object sender, string message)
        {
            // The Message payload is itself a JSON string built by Send(command, payload), so each
            // case deserializes it a second time into its own type.
            var receiveMessage = JsonSerializer.Deserialize<Message>(message);
            if (receiveMessage == null)
                return;

            switch (receiveMessage?.Command)
            {
                case "ConnectToConsole":
                    count++;
                    _logger.LogInformation($"Received ConnectToConsole command. Count: {count}");

                    // The payload carries the console's candidate addresses, port, hex AES key and
                    // IV, scale, user name and thumbnail flag.
                    var connectMessage = JsonSerializer.Deserialize<DesktopSend>(receiveMessage.Payload);

                    if (connectMessage == null)
                        return;

                    _consoleConnectionManager.ConnectToConsole(connectMessage);
                    break;

                case "Thumbnail":
                    var thumbnailMessage = JsonSerializer.Deserialize<Thumbnail>(receiveMessage.Payload);

                    if (thumbnailMessage == null)
                        return;

                    try
                    {
                        var edProThumbnail = GetEdProThumbnail(thumbnailMessage);

                        // A false result means there is no live console link or the send failed.
                        // In that case the client is told to stop sending thumbnails, and the
                        // third argument marks the message as a proxy message.
                        if (!_consoleConnectionManager.SendThumbnail(edProThumbnail))
                        {
                            _logger.LogInformation("Sending StopThumbnails message");
                            _clientConnection.Send("StopThumbnails", null, true);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Both a malformed data string and empty image data end up here, so one
                        // bad thumbnail is only logged and the connection keeps running.
                        _logger.LogError(ex, "Failed to send thumbnail to console connections.");
                    }
                    break;

                default:
                    _logger.LogWarning("Unhandled message: '" + receiveMessage?.Command + "'");
                    break;
            }
        }

        private EdProThumbnail GetEdProThumbnail(Thumbnail thumbnail)
        {
            // ThumbnailData is read as a data URL: for "data:image/png;base64,iVBOR..." the call
            // Split(',')[1] picks "iVBOR...". A string with no comma throws an index exception and
            // bad base64 throws a FormatException; both reach the caller's catch.
            var data = Convert.FromBase64String(thumbnail.ThumbnailData.Split(',')[1]);

            if (data.Length == 0)
            {
                _logger.LogWarning("Thumbnail data is empty after conversion");
                // Throwing instead of returning null lets the caller's single catch treat this
                // like any other decode failure.
                throw new ArgumentException("Thumbnail data is empty after conversion");
            }

            return new EdProThumbnail(data, thumbnail.Width, thumbnail.Height);
        }

        private void ConsoleMessageReceived(object sender, byte[] data)
        {
            // The header mirrors the one SendThumbnail builds: size in bytes 0–3 and message type
            // in bytes 4–7. A packet shorter than 8 bytes throws here.
            var cmd = (ConsoleMessageType)BitConverter.ToInt32(data, 4);

            // Only picture, mouse and keyboard packets are handled. Message-data, cursor-position
            // and unknown packets fall to default and are dropped.
            switch (cmd)
            {
                case ConsoleMessageType.PICTUREDATA:
                    if (_bitmapAssembler == null)
                        _bitmapAssembler = new BitmapAssembler();

                    _bitmapAssembler.ProcessMessage(data);

                    DateTime now = DateTime.Now;
                    // Every picture packet feeds the assembler, but at most one frame per second
                    // goes to the client. For example, after a send at 0.0 s, packets at 0.4 s and
                    // 1.2 s produce a frame only at 1.2 s. Because the comparison is strict,
                    // exactly 1.0 s does not pass.
                    if (now - _lastScreenshotSentTime > TimeSpan.FromSeconds(1))
                    {
                        // The timestamp is updated before GetFrame, so a null frame still uses up
                        // that second's slot.
                        _lastScreenshotSentTime = now;
                        _logger.LogDebug("Sending screenshot to Chromebook");

                        var frame = _bitmapAssembler.GetFrame();

                        if (frame == null)
                            return;

                        // The screen size is passed as both the frame size and the screen size, so
                        // each frame covers the whole screen from origin 0,0.
                        var comms = new BroadcastFrame(frame, _bitmapAssembler.ScreenWidth, _bitmapAssembler.ScreenHeight,
                                                            _bitmapAssembler.ScreenWidth, _bitmapAssembler.ScreenHeight);
                        _clientConnection.Send("BroadcastFrame", comms, true);
                    }
                    break;

                case ConsoleMessageType.MOUSEOPERATION:
                    // Mouse packet layout: the int16 at 8 is the event code, the one at 10 is read
                    // but unused, 12 and 14 are x and y, and 16 is the wheel value.
                    var postation1 = BitConverter.ToInt16(data, 8);
                    var position2 = BitConverter.ToInt16(data, 10);
                    var position3 = BitConverter.ToInt16(data, 12);
                    var position4 = BitConverter.ToInt16(data, 14);
                    var position5 = BitConverter.ToInt16(data, 16);

                    // Only 0x0004, 0x0010, 0x0040 and 0x0800 are forwarded, which are the
                    // button-up and wheel codes in MouseEventType. Movement and button-down codes
                    // match no case and are dropped.
                    switch (postation1)
                    {
                        case 0x0004:
                            var edMouseEvent = new MouseEvent((MouseEventType)postation1, position3, position4, position5);
                            _clientConnection.Send("RemoteCtrlMouseCommand", edMouseEvent, true);
                            break;

                        case 0x0010:
                        case 0x0040:
                            var edMouseUpEvent = new MouseEvent((MouseEventType)postation1, position3, position4, position5);
                            _clientConnection.Send("RemoteCtrlMouseCommand", edMouseUpEvent, true);
                            break;

                        case 0x00000800:
                            var edMouseWheelEvent = new MouseEvent((MouseEventType)postation1, position3, position4, position5);
                            _clientConnection.Send("RemoteCtrlMouseCommand", edMouseWheelEvent, true);
                            break;
                    }
                    break;

                case ConsoleMessageType.KEYBDOPERATION:
                    // The int16 at 8 is treated as a press when it is 0x0001 and as a release
                    // otherwise. The int16 at 10 is the key code.
                    var postation = BitConverter.ToInt16(data, 8);
                    var keyCode = BitConverter.ToInt16(data, 10);
                    var keyChar = "";
                    var isBackSpace = false;
                    var edKeyEvent = new KeyEvent(keyChar, isBackSpace);
                    // A KeyEvent is sent for every keyboard packet. Presses and releases that
                    // yield no character, including shift itself, go out with an empty Key.
                    if (postation == 0x0001)
                    {
                        if (keyCode == 0x10)
                        {
                            // Shift only records state; keyChar stays empty for this packet.
                            shiftPressed = true;
                        }
                        else if (keyCode == 0x08 || keyCode == 0x2E)
                        {
                            keyChar = " ";
                            // Codes 0x08 and 0x2E both become a backspace event that carries a
                            // single space.
                            isBackSpace = true;
                        }
                        else if (keyCode == 0x0D)
                        {
                            // Code 0x0D becomes a newline character.
                            keyChar = "\n";
                        }
                        else if (shiftPressed)
                        {
                            // While shift is held, digits 48–57 and the listed punctuation codes
                            // map to the symbols in this table; for example, keyCode 49 yields
                            // "!".
                            switch (keyCode)
                            {
                                case 48:
                                    keyChar = ")";
                                    break;
                                case 49:
                                    keyChar = "!";
                                    break;
                                case 50:
                                    keyChar = "\"";
                                    break;
                                case 51:
                                    keyChar = "£";
                                    break;
                                case 52:
                                    keyChar = "$";
                                    break;
                                case 53:
                                    keyChar = "%";
                                    break;
                                case 54:
                                    keyChar = "^";
                                    break;
                                case 55:
                                    keyChar = "&";
                                    break;
                                case 56:
                                    keyChar = "*";
                                    break;
                                case 57:
                                    keyChar = "(";
                                    break;
                                case 0x2D:
                                    keyChar = "_";
                                    break;
                                case 0x27:
                                    keyChar = "@";
                                    break;
                                case 0x2C:
                                case 0x2F:
                                    keyCode += 16;
                                    break;
                                case 0xBA:
                                    keyChar = ":";
                                    break;
                                case 0xBB:
                                    keyChar = "+";
                                    break;
                                case 0xBC:
                                    keyChar = "<";
                                    break;
                                case 0xBD:
                                    keyChar = "_";
                                    break;
                                case 0xBE:
                                    keyChar = ">";
                                    break;
                                case 0xBF:
                                    keyChar = "?";
                                    break;
                                case 0xDB:
                                    keyChar = "{";
                                    break;
                                case 0xDD:
                                    keyChar = "}";
                                    break;
                                case 0xDE:
                                    keyChar = "~";
                                    break;
                                default:
                                    // Codes missing from the table keep KeyTranslator's result as
                                    // returned, with no lowercasing.
                                    keyChar = KeyTranslator.TranslateKey((uint)keyCode);
                                    break;
                            }
                        }
                        else
                        {
                            // Without shift, the translated text is lowercased.
                            keyChar = KeyTranslator.TranslateKey((uint)keyCode).ToLower();
                        }
                    }
                    else
                    {
                        if (keyCode == 0x10)
                        {
                            // Only a shift release changes state. Any other release still sends a
                            // KeyEvent with an empty key.
                            shiftPressed = false;
                        }
                    }
                    edKeyEvent = new KeyEvent(keyChar, isBackSpace);
                    _clientConnection.Send("RemoteCtrlKeyCommand", edKeyEvent, true);
                    break;

                default:
                    break;
            }
        }
    }
}
