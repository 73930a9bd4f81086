namespace Clever.ImportClients
{
    public interface IImportClientFactory
    {
        ICleverClient Build(string token);
    }
}
