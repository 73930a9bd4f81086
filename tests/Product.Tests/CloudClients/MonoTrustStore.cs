using System;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;

namespace Product.Tests.CloudClients
{
    /// <summary>
    /// HTTPS clients under Mono check a server against Mono's own trust store: a stand-in's self-signed certificate
    /// is put in the user's store (as cert-sync --user would) for a test's length only.
    /// </summary>
    internal static class MonoTrustStore
    {
        public static void Trust(X509Certificate2 certificate) => Call(certificate, "Import");

        public static void Untrust(X509Certificate2 certificate) => Call(certificate, "Remove");

        private static void Call(X509Certificate2 certificate, string action)
        {
            var monoSecurity = Assembly.Load("Mono.Security, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756");
            var stores = monoSecurity.GetType("Mono.Security.X509.X509StoreManager").GetProperty("NewCurrentUser").GetValue(null);
            var trust = stores.GetType().GetProperty("TrustedRoot").GetValue(stores);
            var cert = Activator.CreateInstance(monoSecurity.GetType("Mono.Security.X509.X509Certificate"), certificate.RawData);
            trust.GetType().GetMethod(action, new[] { cert.GetType() }).Invoke(trust, new[] { cert });
        }
    }
}
