using ConnectionServiceClient;
using System.Linq;
using Server.Controllers;
using System;
using System.Collections.Generic;
using System.Security;
using ApplicationDataDLL;
using Definitions;

namespace Server.Services
{
    public interface IActionPolicyItemService
    {
        ApiResponse EnablePolicyAction(string username, string groupId, string policyActionType);
        ApiResponse DisablePolicyAction(string username, string groupId, string policyActionType);
        ApiResponse RetrieveEnabledActionPolicies(string username, string groupId);
    }
}
