// Stand-in for the identity provider whose OpenID Connect metadata the web app reads its token signing keys from
// (SigningKey:MetadataAddress). It serves, over HTTPS on 127.0.0.1, the discovery document and a JWKS built from
// the RSA public keys it is given.
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using StandInCertificates;

namespace OidcIssuer
{
    public class OidcMetadataServer : IDisposable
    {
        private readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 0);
        public ConcurrentDictionary<string, RSAParameters> SigningKeys { get; } = new ConcurrentDictionary<string, RSAParameters>();
        public X509Certificate2 Certificate { get; } = SelfSignedCertificate.Create("127.0.0.1");
        public string Issuer { get; }
        public string MetadataAddress => Issuer + "/.well-known/openid-configuration";
        public int MetadataRequests;

        public OidcMetadataServer(int port = 0)
        {
            _listener = new TcpListener(IPAddress.Loopback, port);
            _listener.Start();
            Issuer = "https://127.0.0.1:" + ((IPEndPoint)_listener.LocalEndpoint).Port;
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

        private void Serve(TcpClient client)
        {
            using (client)
            using (var ssl = new SslStream(client.GetStream()))
            {
                try
                {
                    ssl.AuthenticateAsServer(Certificate);
                    var reader = new StreamReader(ssl, Encoding.ASCII);
                    var requestLine = reader.ReadLine() ?? "";
                    while (!string.IsNullOrEmpty(reader.ReadLine())) { }
                    var parts = requestLine.Split(' ');
                    var path = parts.Length > 1 ? parts[1].Split('?')[0] : "";
                    var body = Answer(parts[0], path);
                    var status = body == null ? "404 Not Found" : "200 OK";
                    var bytes = Encoding.UTF8.GetBytes(body ?? "");
                    var head = Encoding.ASCII.GetBytes($"HTTP/1.1 {status}\r\nContent-Type: application/json\r\nContent-Length: {bytes.Length}\r\nConnection: close\r\n\r\n");
                    ssl.Write(head, 0, head.Length);
                    ssl.Write(bytes, 0, bytes.Length);
                    ssl.Flush();
                }
                catch (IOException) { }
            }
        }

        private string Answer(string method, string path)
        {
            if (method != "GET") return null;
            if (path == "/.well-known/openid-configuration")
            {
                System.Threading.Interlocked.Increment(ref MetadataRequests);
                return new JObject
                {
                    ["issuer"] = Issuer,
                    ["jwks_uri"] = Issuer + "/jwks",
                    ["id_token_signing_alg_values_supported"] = new JArray("RS256"),
                    ["response_types_supported"] = new JArray("code", "id_token", "token"),
                    ["subject_types_supported"] = new JArray("public")
                }.ToString();
            }
            if (path == "/jwks")
            {
                var keys = new JArray();
                foreach (var key in SigningKeys)
                    keys.Add(new JObject
                    {
                        ["kty"] = "RSA", ["use"] = "sig", ["alg"] = "RS256", ["kid"] = key.Key,
                        ["n"] = Base64Url(key.Value.Modulus), ["e"] = Base64Url(key.Value.Exponent)
                    });
                return new JObject { ["keys"] = keys }.ToString();
            }
            return null;
        }

        private static string Base64Url(byte[] data) => Convert.ToBase64String(data).TrimEnd('=').Replace('+', '-').Replace('/', '_');

        public void Dispose() => _listener.Stop();
    }
}
