using ApplicationDataDLL;
using GarneRo.Core;

namespace Client
{
    public interface ITokenAccessRightsRetriever
    {
        Option<clsAccessRight2> ReadAccessRights(string token);
    }
}
