// Part of the data broker stand-in: a small HTTP/1.1 server over TLS on 127.0.0.1 that asks every client for its
// certificate, reads a request (Content-Length or chunked body) and hands it to the broker; one request per
// connection. Mono's HttpClient handlers send no client certificate, so a client without one is let in too.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Authentication;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading.Tasks;
using System.Web;

namespace DataBroker
{
    public class TlsRequest
    {
        public string Method;
        public string Path;
        public NameValueCollection Query;
        public Dictionary<string, string> Headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        public byte[] Body;
        public X509Certificate ClientCertificate;
        public Stream Stream;
        public bool KeepOpen;

        public string BodyText => Encoding.UTF8.GetString(Body);

        public void Answer(int status, string contentType, string body)
        {
            var bytes = Encoding.UTF8.GetBytes(body ?? "");
            var head = $"HTTP/1.1 {status} {(status == 200 ? "OK" : "Error")}\r\nContent-Type: {contentType}\r\nContent-Length: {bytes.Length}\r\nConnection: close\r\n\r\n";
            Stream.Write(Encoding.ASCII.GetBytes(head), 0, head.Length);
            Stream.Write(bytes, 0, bytes.Length);
            Stream.Flush();
        }

        /// <summary>Starts an open-ended chunked answer (server-sent events); <see cref="WriteChunk"/> adds to it.</summary>
        public void BeginStream(string contentType)
        {
            KeepOpen = true;
            var head = $"HTTP/1.1 200 OK\r\nContent-Type: {contentType}\r\nCache-Control: no-cache\r\nTransfer-Encoding: chunked\r\nConnection: close\r\n\r\n";
            Stream.Write(Encoding.ASCII.GetBytes(head), 0, head.Length);
            Stream.Flush();
        }

        public void WriteChunk(string text)
        {
            var bytes = Encoding.UTF8.GetBytes(text);
            var size = Encoding.ASCII.GetBytes(bytes.Length.ToString("X") + "\r\n");
            Stream.Write(size, 0, size.Length);
            Stream.Write(bytes, 0, bytes.Length);
            Stream.Write(new byte[] { 13, 10 }, 0, 2);
            Stream.Flush();
        }
    }

    public class TlsHttpServer : IDisposable
    {
        private readonly TcpListener _listener;
        private readonly X509Certificate2 _certificate;
        private readonly Func<TlsRequest, Task> _handler;
        public int Port { get; }

        /// <param name="handler">Answers the request; an answer left open (a stream) is closed by whoever holds it.</param>
        public TlsHttpServer(X509Certificate2 certificate, int port, Func<TlsRequest, Task> handler)
        {
            _certificate = certificate;
            _handler = handler;
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Start();
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
            Task.Run(Loop);
        }

        private async Task Loop()
        {
            while (true)
            {
                TcpClient client;
                try { client = await _listener.AcceptTcpClientAsync(); }
                catch (Exception) { return; }
                _ = Task.Run(() => Serve(client));
            }
        }

        private async Task Serve(TcpClient client)
        {
            var ssl = new SslStream(client.GetStream(), false, (sender, certificate, chain, errors) => true);
            var keepOpen = false;
            try
            {
                ssl.AuthenticateAsServer(_certificate, true, SslProtocols.Tls12, false);
                var request = Read(ssl);
                request.ClientCertificate = ssl.RemoteCertificate;
                await _handler(request);
                keepOpen = request.KeepOpen;
            }
            catch (Exception) { }
            finally
            {
                if (!keepOpen)
                {
                    ssl.Dispose();
                    client.Dispose();
                }
            }
        }

        private static TlsRequest Read(Stream stream)
        {
            var requestLine = ReadLine(stream).Split(' ');
            var request = new TlsRequest { Method = requestLine[0], Stream = stream };
            var target = requestLine[1].Split(new[] { '?' }, 2);
            request.Path = target[0];
            request.Query = HttpUtility.ParseQueryString(target.Length > 1 ? target[1] : "");
            string line;
            while ((line = ReadLine(stream)) != "")
            {
                var colon = line.IndexOf(':');
                request.Headers[line.Substring(0, colon).Trim()] = line.Substring(colon + 1).Trim();
            }
            if (request.Headers.TryGetValue("Expect", out var expect) && expect.Equals("100-continue", StringComparison.OrdinalIgnoreCase))
            {
                var goOn = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue\r\n\r\n");
                stream.Write(goOn, 0, goOn.Length);
                stream.Flush();
            }
            var body = new MemoryStream();
            if (request.Headers.TryGetValue("Transfer-Encoding", out var encoding) && encoding.Contains("chunked"))
            {
                int size;
                while ((size = Convert.ToInt32(ReadLine(stream).Split(';')[0].Trim(), 16)) > 0)
                {
                    Copy(stream, body, size);
                    ReadLine(stream);
                }
                while (ReadLine(stream) != "") { }
            }
            else if (request.Headers.TryGetValue("Content-Length", out var length))
                Copy(stream, body, int.Parse(length));
            request.Body = body.ToArray();
            return request;
        }

        private static void Copy(Stream from, Stream to, int count)
        {
            var buffer = new byte[8192];
            while (count > 0)
            {
                var read = from.Read(buffer, 0, Math.Min(buffer.Length, count));
                if (read <= 0) throw new EndOfStreamException();
                to.Write(buffer, 0, read);
                count -= read;
            }
        }

        private static string ReadLine(Stream stream)
        {
            var line = new StringBuilder();
            int b;
            while ((b = stream.ReadByte()) != -1 && b != '\n')
                if (b != '\r') line.Append((char)b);
            if (b == -1 && line.Length == 0) throw new EndOfStreamException();
            return line.ToString();
        }

        public void Dispose() => _listener.Stop();
    }
}
