/*
 * Declares a compressor that turns one byte array into another.
 */
namespace ConnectionServiceClient
{
    public interface ICompressor
    {
        byte[] Compress(byte[] bytesToCompress);
    }
}
