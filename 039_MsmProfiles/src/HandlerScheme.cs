using Newtonsoft.Json.Linq;

namespace MsmProfiles
{
    public class HandlerScheme
    {
        public string Handler;
        public JObject Metadata;
    }
}
