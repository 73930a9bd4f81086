using System;

namespace Server.Controllers
{
    [AttributeUsage(AttributeTargets.Interface | AttributeTargets.Class)]
    public class WebApiControllerAttribute : Attribute
    {
    }
}
