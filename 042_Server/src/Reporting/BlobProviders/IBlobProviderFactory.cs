/*
 * Picks the blob provider for a named reporting source.
 */
namespace Server.Reporting.BlobProviders
{
    public interface IBlobProviderFactory
    {
        IBlobProvider GetBlobProvider(string source);
    }
}
