/*
 * Decides whether a command may reach a client. Only the MyOpenWindows, SendOpenWindows and
 * SendSessionHistory commands are checked, against the group policy service's view permission for
 * that client. Every other command passes unconditionally. Each decision on a checked command is
 * logged as filtered or allowed.
 */
using GarneRo.Core;
using Server.Services;
using log4net;
using System.Reflection;

namespace Server
{
    public class CommandMessageFilter : ICommandMessageFilter
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly IGroupPolicyService _service;
        public CommandMessageFilter(IGroupPolicyService service)
        {
            _service = service;
        }

        public bool ShouldAllow(CommandName command, IClient client)
        {
            //From this point down check if we are allowed to see client screens through group settings.
            var messageTypesFilter = command == CommandName.MyOpenWindows || command == CommandName.SendOpenWindows || command == CommandName.SendSessionHistory;
            if (!messageTypesFilter)
            {
                return true;
            }
            // The verdict comes wholly from the service; this method adds only the command-type
            // gate and logging.
            var allow = _service.CanViewConsideringGroupPriority(client);
            if (!allow)
            {
                Log.InfoFormat("Filtering command '{0}' for ID: {1}", command, client.ID);
            }
            else
            {
                Log.InfoFormat("Allowing command '{0}' for ID: {1}", command, client?.ID.ToString() ?? "");
            }
            return allow;
        }
    }
}
