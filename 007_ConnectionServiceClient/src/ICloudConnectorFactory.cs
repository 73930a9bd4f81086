/*
 * Declares a factory whose Build method supplies an ICloudConnector.
 */
namespace ConnectionServiceClient
{
    public interface ICloudConnectorFactory
    {
        ICloudConnector Build();
    }
}
