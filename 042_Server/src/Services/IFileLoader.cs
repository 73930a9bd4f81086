using System.IO;

namespace Server.Services
{
    public interface IFileLoader
    {
        Stream Open(string filename);
    }
}
