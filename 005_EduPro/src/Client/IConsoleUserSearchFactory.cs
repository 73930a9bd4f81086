using GarneRo.Core;

namespace Client
{
    public interface IConsoleUserSearchFactory
    {
        IConsoleUserSearch Build();
    }
}
