/*
 * Installs a certificate, given as raw bytes, into the local machine's third-party root authority
 * store. Any failure, from parsing the bytes or from writing to the store, is logged and not
 * thrown, so callers get no signal of success.
 */
using System;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using log4net;

namespace Utilities
{
    public class CertificateAuthorityLoader
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public static void LoadToTrustedRootAuthorityOnLocalMachine(byte[] certificateDataFromResources)
        {
            try
            {
                LoadCertificateToLocalMachine(new X509Certificate2(certificateDataFromResources));
            }
            catch (Exception ex)
            {
                Log.Error($"LoadToTrustedRootAuthorityOnLocalMachine: ", ex);
            }
        }

        private static void LoadCertificateToLocalMachine(X509Certificate2 certificateAuthorityCertificate)
        {
            // The certificate passed in is disposed together with the store when this block ends.
            using (certificateAuthorityCertificate)
            using (var certificateStore = new X509Store(StoreName.AuthRoot, StoreLocation.LocalMachine))
            {
                // If the store cannot be opened for writing, the exception reaches the catch in
                // the public method and is only logged.
                certificateStore.Open(OpenFlags.ReadWrite);
                certificateStore.Add(certificateAuthorityCertificate);

                certificateStore.Close();
            }
        }
    }
}
