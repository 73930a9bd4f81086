namespace Web.Services
{
    public interface IVersionService
    {
        string GetVersion();
    }
}
