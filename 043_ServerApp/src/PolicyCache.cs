using System;
using System.Threading.Tasks;
using ApplicationDataDLL;

namespace ServerApp
{
    public class PolicyCache
    {
        private readonly Func<String, String> _sendMessage;
        private readonly clsApplicationData _applicationData;
        private String _policyHash = "";

        public PolicyCache(Func<String, String> sendMessage, clsApplicationData applicationData)
        {
            _sendMessage = sendMessage;
            _applicationData = applicationData;
        }

        public Task UpdateCache()
        {
            return Task.Run(() =>
            {
                var newPolicyHash = _sendMessage("GET_POLICY_HASH");
                if (newPolicyHash != _policyHash)
                {
                    _applicationData.PolicyList = _sendMessage("GetPolicyList").Split(Message.ParamTag);
                    _policyHash = newPolicyHash;
                }
            });
        }
    }
}
