using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using Definitions;

namespace ServerApp.Clever
{
    public static class ConsoleAccessRightsExtensions
    {
        public static IEnumerable<string> GetEntityNamesForAllUsers(this IEnumerable<clsAccessRight2> consoleAccessRights)
        {
            return consoleAccessRights.Where(car => car.EntityType == EntityType.User).Select(car => car.EntityName);
        }
    }
}
