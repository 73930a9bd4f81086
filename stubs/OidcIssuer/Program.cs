// Stand-in for the identity provider's OpenID Connect metadata endpoint: serves, on 127.0.0.1, the RSA public
// keys found in the given XML key files (RSA.ToXmlString), each under its file name as key id.
// Usage: OidcIssuer.exe PORT KEY.xml [KEY2.xml ...]
using System;
using System.IO;
using System.Security.Cryptography;

namespace OidcIssuer
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            using (var server = new OidcMetadataServer(int.Parse(args[0])))
            {
                for (var i = 1; i < args.Length; i++)
                    using (var rsa = new RSACryptoServiceProvider())
                    {
                        rsa.FromXmlString(File.ReadAllText(args[i]));
                        server.SigningKeys[Path.GetFileNameWithoutExtension(args[i])] = rsa.ExportParameters(false);
                    }
                Console.WriteLine("Metadata at " + server.MetadataAddress + " (Enter stops it; without a console it runs until killed)");
                if (Console.ReadLine() == null) System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            }
        }
    }
}
