/*
 * Gzip-compresses a byte array fully in memory by streaming it through a GZipStream in 8 KB
 * chunks.
 */
using System.IO;
using System.IO.Compression;

namespace ConnectionServiceClient
{
    public class Compressor : ICompressor
    {
        public byte[] Compress(byte[] bytesToCompress)
        {
            using (var m = new MemoryStream(bytesToCompress))
            using (var compressed = new MemoryStream())
            {
                using (var gs = new GZipStream(compressed, CompressionMode.Compress))
                    CopyBetweenStreams(m, gs);

                // Runs only after the GZipStream is disposed, because disposal writes the final
                // block and footer; ToArray still works on the closed MemoryStream.
                return compressed.ToArray();
            }
        }

        private void CopyBetweenStreams(Stream src, Stream dest)
        {
            var bytes = new byte[8192];
            int n;
            // Stops once Read returns 0, so empty input still yields a valid gzip header and
            // footer.
            do
            {
                n = src.Read(bytes, 0, bytes.Length);
                dest.Write(bytes, 0, n);
            } while (n != 0);
        }
    }
}
