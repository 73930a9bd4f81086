/*
 * Downloads a file over HTTP to a local path, either as it arrives or decrypted with AES on the
 * way to disk. Both methods return true on success. On any exception they log a warning and return
 * false.
 */
using log4net;
using System;
using System.IO;
using System.Net;
using System.Reflection;
using System.Security.Cryptography;

namespace Client.Patch
{
    public class HttpGetFile
    {
        private static readonly ILog Log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        public bool GetFile(string uri, string filename)
        {
            try
            {
                var request = (HttpWebRequest)WebRequest.Create(uri);
                // Gzip or deflate responses are decompressed by the request itself, before the
                // bytes are copied.
                request.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;

                using (var response = (HttpWebResponse)request.GetResponse())
                using (var stream = response.GetResponseStream())
                using (var streamReader = new StreamReader(stream))
                using (var toFile = new FileStream(filename, FileMode.Create))
                {
                    // The raw base stream is copied, so the reader does no text decoding and
                    // binary content is written byte for byte. FileMode.Create overwrites any
                    // existing file at that path.
                    streamReader.BaseStream.CopyTo(toFile);
                    return true;
                }
            }
            catch (Exception ex)
            {
                Log.WarnFormat("Exception getting file {0} to {1} - {2}", uri, filename, ex);
            }
            return false;
        }

        public bool GetEncrptedFile(string uri, string filename, byte[] key, byte[] IV)
        {
            try
            {
                var request = (HttpWebRequest)WebRequest.Create(uri);
                request.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;

                using (var response = (HttpWebResponse)request.GetResponse())
                using (var stream = response.GetResponseStream())
                using (var streamReader = new StreamReader(stream))
                {
                    using (var toFile = new FileStream(filename, FileMode.Create))
                    using (var aes = new AesCryptoServiceProvider()
                    {
                        Key = key,
                        IV = IV,
                    })
                    using (var decryptor = aes.CreateDecryptor())
                    using (var desEncypt = new CryptoStream(toFile, decryptor, CryptoStreamMode.Write))
                    {
                        streamReader.BaseStream.CopyTo(desEncypt);
                        
                        
                        // FlushFinalBlock writes the last decrypted block and removes the padding.
                        // A wrong key or corrupt data typically shows up here as a
                        // CryptographicException, which the catch below handles.
                        desEncypt.FlushFinalBlock();
                        toFile.Close();
                        desEncypt.Close();

                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.WarnFormat("Exception getting file {0} to {1} - {2}", uri, filename, ex);
            }
            return false;
        } 
    }

    
}
