using Newtonsoft.Json;

namespace ServerApp.Clever
{
    public class CleverIntegration : ICleverIntegration
    {
        private readonly IServerAppAdapter _adapter;

        public CleverIntegration(IServerAppAdapter adapter)
        {
            _adapter = adapter;
        }

        public RetrieveInfo GetCleverIds(string districtId)
        {
            var reponse = _adapter.SendMessageToServer(new Message("CLEVER_GET_INFO", districtId));
            var errorMessage = reponse == "True" ? "" : reponse;
            return JsonConvert.DeserializeObject<RetrieveInfo>(errorMessage ?? "");
        }
    }
}
