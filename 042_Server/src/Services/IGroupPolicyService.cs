using ApplicationDataDLL;
using System.Linq;
using Server.Controllers;
using IClient = Server.IClient;

namespace Server.Services
{
    public interface IGroupPolicyService
    {
        bool CanViewIgnoringGroupPriority(IClient client);
        bool CanViewConsideringGroupPriority(IClient client);
    }
}
