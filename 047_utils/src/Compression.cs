/*
 * Compresses byte arrays to gzip form and decompresses them back, using GZipStream over in-memory
 * streams. Compression lets exceptions propagate. Decompression logs any failure and returns null,
 * so callers of DecompressByte must check for a null result.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Drawing.Imaging;

[Serializable]
public class Compression
{
    private class CompressedObject
    {
        public byte[] compressedObject;

        public CompressedObject(byte[] CompressedObject)
        {
            compressedObject = CompressedObject;
        }
    }

    public static byte[] CompressByte(byte[] byteSource)
    {
        MemoryStream ms = new MemoryStream();
        // The third argument leaves the MemoryStream open, so disposing the gzip stream below
        // writes its final block and footer while the buffer stays readable; reading before that
        // dispose would copy incomplete gzip data.
        GZipStream zipStream = new GZipStream(ms, CompressionMode.Compress, true);

        zipStream.Write(byteSource, 0, byteSource.Length);
        zipStream.Dispose();

        ms.Position = 0;
        byte[] compressed = new byte[ms.Length];
        ms.Read(compressed, 0, compressed.Length);
        ms.Dispose();

        return compressed;
    }

    public static byte[] DecompressByte(byte[] gzip)
    {
        try
        {          
            // Create a GZIP stream with decompression mode.
            // ... Then create a buffer and write into while reading from the GZIP stream.
            using (GZipStream stream = new GZipStream(new MemoryStream(gzip), CompressionMode.Decompress))
            {
                const int size = 4096;
                byte[] buffer = new byte[size];
                using (MemoryStream memory = new MemoryStream())
                {
                    int count = 0;
                    // Reads decompressed output in 4096-byte chunks until Read returns 0, copying
                    // only the count actually read, since a read may fill less than the whole
                    // buffer.
                    do
                    {
                        count = stream.Read(buffer, 0, size);
                        if (count > 0)
                        {
                            memory.Write(buffer, 0, count);
                        }
                    }
                    while (count > 0);
                    return memory.ToArray();
                }
            }
        }
        catch (Exception e)
        {
            utils.Log.LogMessage("exam.XMLserialize", utils.LogLevel.Backend, "Exception decompressing stream error={0}", e.ToString());
            return null;
        }
    }

}
