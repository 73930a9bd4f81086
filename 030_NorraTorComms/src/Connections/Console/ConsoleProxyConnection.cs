/*
 * Holds one TCP link to a console. Every packet on it is AES-encrypted and prefixed with the
 * 4-byte length of its ciphertext. TryConnect walks an address list until one accepts, runs a
 * challenge exchange, then starts a background thread that decrypts each incoming packet and
 * raises dataReceived with the plain bytes. SendThumbnail builds a picture packet with a 20-byte
 * header and sends it through the same framing. _isConnected is shared between that thread,
 * SendThumbnail and Close: the receive loop runs while it is set, clears it on any error, and
 * sends then report failure.
 */
using NorraTor.Comms.Messages.Enums;
using NorraTor.Comms.Messages.Payloads;
using NorraTor.Comms.Tcp;
using Microsoft.Extensions.Logging;
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Threading;

namespace NorraTor.Comms.Connections.Console
{

    internal class ConsoleProxyConnection
    {
        private readonly ILogger<ConsoleProxyConnection> _logger;
        private ITcpClient _tcpClient;
        private readonly RandomNumberGenerator _rand;
        /// <summary>
        /// Parsed once from hex in the constructor; every Encrypt and Decrypt call reuses this key
        /// and the IV below.
        /// </summary>
        private readonly byte[] _aesKey;
        private readonly byte[] _aesIv;
        private readonly string _username;
        private readonly int _consoleId;
        private readonly double _scale;
        /// <summary>
        /// Set only after authentication succeeds. Cleared by Close, by a connect failure, or by
        /// the receive thread when a read fails.
        /// </summary>
        private bool _isConnected;

        private Thread _receiveThread;

        public event EventHandler<byte[]> dataReceived;

        public ConsoleProxyConnection(ILogger<ConsoleProxyConnection> logger, string aesKey, string aesIv, string username, int consoleId, double scale)
        {
            _logger = logger;
            _aesKey = StringToByteArray(aesKey);
            _aesIv = StringToByteArray(aesIv);
            _username = username;
            _consoleId = consoleId;
            _scale = scale;
            _rand = RandomNumberGenerator.Create();
        }

        /// <summary>
        /// Addresses are tried in order, and the first that both connects and authenticates wins.
        /// An exception during authentication is logged and the next address is tried. Returns
        /// false once the list is exhausted, including when the list is empty.
        /// </summary>
        public bool TryConnect(string[] ipList, int port)
        {
            foreach (var ip in ipList)
            {
                try
                {
                    if (TryConnectToSpecificIP(ip, port))
                    {
                        _logger.LogInformation($"Connected to {ip}:{port}");
                        // Authentication has to finish before the receive thread starts. Otherwise
                        // that thread could consume the console's reply as ordinary data.
                        Authenticate();
                        _isConnected = true;
                        _receiveThread = new Thread(ReceiveThread);
                        _receiveThread.Start();
                        return true;
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogError($"Exception for address {ip}:{port}: {ex}");
                    _isConnected = false;
                }
            }

            return false;
        }

        public bool SendThumbnail(EdProThumbnail thumbnail)
        {
            try
            {
                if (!_isConnected)
                {
                    return false;
                }

                // Width and height are truncated to 16 bits, so values above 32767 wrap.
                var width = (short)thumbnail.Width;
                var height = (short)thumbnail.Height;
                // The size field counts the 16 header bytes after itself plus the image. For a
                // 1000-byte image it is 1016, and all 20 + 1000 bytes are encrypted as one packet.
                var size = thumbnail.Data.Length + 16;
                var headerCropped = new byte[0x14];
                BitConverter.GetBytes(size).CopyTo(headerCropped, 0);
                BitConverter.GetBytes((int)ConsoleMessageType.PICTUREDATA).CopyTo(headerCropped, 4);
                // Offsets 8 and 10 stay zero. Width and height are then written twice, at 12/14
                // and again at 16/18.
                BitConverter.GetBytes((short)0).CopyTo(headerCropped, 8);
                BitConverter.GetBytes((short)0).CopyTo(headerCropped, 10);
                BitConverter.GetBytes(width).CopyTo(headerCropped, 12);
                BitConverter.GetBytes(height).CopyTo(headerCropped, 14);
                BitConverter.GetBytes(width).CopyTo(headerCropped, 16);
                BitConverter.GetBytes(height).CopyTo(headerCropped, 18);
                var thumbnailBytes = headerCropped.Concat(thumbnail.Data).ToArray();
                EncryptAndSendBytes(thumbnailBytes);
            }
            catch (Exception)
            {
                _logger.LogWarning("Error sending thumbnail. Console disconnected?");
                return false;
            }

            return true;
        }

        /// <summary>
        /// A connect failure returns false instead of throwing, so TryConnect moves on to the next
        /// address. _tcpClient is replaced only when the connect succeeds.
        /// </summary>
        private bool TryConnectToSpecificIP(string ip, int port)
        {
            var client = new TcpClient();
            try
            {
                client.Connect(ip, port);
            }
            catch (Exception)
            {
                return false;
            }

            _tcpClient = client;
            return true;
        }

        private void Authenticate()
        {
            // Sends 4 random bytes, reads the console's reply, applies (value XOR 77) + 34, and
            // sends the result back as 4 bytes in machine byte order. For example, a reply of 100
            // gives (100 ^ 77) + 34 = 41 + 34 = 75.
            var rand = new byte[4];
            _rand.GetBytes(rand);
            EncryptAndSendBytes(rand);

            byte[] outBuff = BitConverter.GetBytes((BitConverter.ToInt32(ReceiveAndDecryptBytes(), 0) ^ 77) + 34);
            EncryptAndSendBytes(outBuff);
        }

        private byte[] ReceiveAndDecryptBytes()
        {
            var sizeBuff = new byte[4];
            // The prefix gives the ciphertext length. A negative value is rejected before any
            // buffer is allocated.
            _tcpClient.Receive(ref sizeBuff);
            var size = BitConverter.ToInt32(sizeBuff, 0);
            if (size < 0)
            {
                throw new InvalidDataException($"Invalid packet size {size}.");
            }

            var inBuff = ReceiveBytes(size);
            return Decrypt(inBuff);
        }

        private byte[] ReceiveBytes(int size)
        {
            // Packets up to 81920 bytes are read into one buffer. Larger ones are read in chunks;
            // for example, 200,000 bytes arrive as 81920 + 81920 + 36160.
            const int chunkSize = 81920;
            if (size <= chunkSize)
            {
                var buff = new byte[size];
                _tcpClient.Receive(ref buff);
                return buff;
            }

            // Read large packets in pieces so memory grows only with the data actually received.
            using (var ms = new MemoryStream())
            {
                var remaining = size;
                while (remaining > 0)
                {
                    var chunk = new byte[Math.Min(chunkSize, remaining)];
                    _tcpClient.Receive(ref chunk);
                    ms.Write(chunk, 0, chunk.Length);
                    remaining -= chunk.Length;
                }
                return ms.ToArray();
            }
        }

        private byte[] Decrypt(byte[] data)
        {
            byte[] decrypted;
            // A new instance with the same key and IV is created for every packet, so each packet
            // decrypts independently of earlier ones. The CryptoStream strips the padding, so the
            // result can be shorter than data.
            using (var decryptor = Rijndael.Create())
            {
                decryptor.Key = _aesKey;
                decryptor.IV = _aesIv;

                // Create a decryptor to perform the stream transform.
                using (var transform = decryptor.CreateDecryptor(decryptor.Key, decryptor.IV))
                {

                    // Create the streams used for decryption.
                    using (var msDecrypt = new MemoryStream(data))
                    {
                        using (var csDecrypt = new CryptoStream(msDecrypt, transform, CryptoStreamMode.Read))
                        {
                            using (var msPlain = new MemoryStream())
                            {
                                csDecrypt.CopyTo(msPlain);
                                decrypted = msPlain.ToArray();
                            }
                        }
                    }
                }
            }
            return decrypted;
        }

        private void EncryptAndSendBytes(byte[] data)
        {
            var encryptedData = Encrypt(data);
            // The prefix counts the encrypted bytes, which padding makes longer than data; that is
            // the length ReceiveAndDecryptBytes reads on the receiving side.
            var sizeBuff = BitConverter.GetBytes(encryptedData.Length);

            if (_tcpClient == null)
            {
                throw new InvalidOperationException("TCP client is not initialized.");
            }

            _tcpClient.Send(sizeBuff);
            _tcpClient.Send(encryptedData);
        }

        private byte[] Encrypt(byte[] data)
        {
            byte[] encrypted;
            using (var encryptor = Rijndael.Create())
            {
                encryptor.Key = _aesKey;
                encryptor.IV = _aesIv;

                // Create an encryptor to perform the stream transform.
                using (var transform = encryptor.CreateEncryptor(encryptor.Key, encryptor.IV))
                {

                    // Create the streams used for encryption.
                    using (var msEncrypt = new MemoryStream())
                    {
                        using (var csEncrypt = new CryptoStream(msEncrypt, transform, CryptoStreamMode.Write))
                        {
                            csEncrypt.Write(data, 0, data.Length);
                            // Closing flushes the final padded block into msEncrypt; ToArray
                            // before this would miss it.
                            csEncrypt.Close();
                        }
                        encrypted = msEncrypt.ToArray();
                    }
                }
            }
            return encrypted;
        }

        /// <summary>
        /// Each pair of hex digits becomes one byte, so "0aFF" gives {0x0A, 0xFF}. An odd-length
        /// string throws on its final single-digit substring.
        /// </summary>
        private byte[] StringToByteArray(string hex)
        {
            return Enumerable.Range(0, hex.Length)
                             .Where(x => x % 2 == 0)
                             .Select(x => Convert.ToByte(hex.Substring(x, 2), 16))
                             .ToArray();
        }

        /// <summary>
        /// Runs on its own thread, and dataReceived handlers execute there one packet at a time in
        /// arrival order. Any exception, including a read on a link that Close has disconnected,
        /// ends the loop and clears _isConnected.
        /// </summary>
        private void ReceiveThread()
        {
            try
            {
                while (_isConnected)
                {
                    var data = ReceiveAndDecryptBytes();
                    dataReceived?.Invoke(this, data);
                }
            }
            catch (Exception ex)
            {
                _logger.LogInformation("Exception reading data: " + ex.Message);
                _isConnected = false;
            }
        }

        /// <summary>
        /// Clearing the flag makes SendThumbnail return false from now on. The receive thread stops
        /// when its read fails or when it next checks the loop condition.
        /// </summary>
        public void Close()
        {
            _tcpClient?.Disconnect();
            _isConnected = false;
        }
    }
}
