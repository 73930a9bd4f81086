/*
 * Builds the caller's identity for a request from its headers: the user header as given, plus the
 * console username the user search finds for it.
 */
using GarneRo.Core;
using Newtonsoft.Json.Linq;

namespace ConnectionServiceClient
{
    public class RequestContext
    {
        public string User { get; set; }
        public string FullyQualifiedUser { get; set; }

        public override string ToString()
        {
            return $"[User: {User} (FQU:{FullyQualifiedUser})]";
        }
    }

    public class RequestContextBuilder
    {
        private readonly IConsoleUserSearch _userSearch;

        public RequestContextBuilder(IConsoleUserSearch userSearch)
        {
            _userSearch = userSearch;
        }

        public RequestContext Build(JObject request)
        {
            var headers = request["headers"];
            // Requests without a headers object get no context at all; the result is null.
            if (headers == null)
            {
                return null;
            }

            // A missing user header is searched for as an empty string.
            var fullyQualifiedUser = (headers.Value<string>("user") ?? "");
            var user = _userSearch.FindConsoleUsername(fullyQualifiedUser);
            return new RequestContext
            {
                FullyQualifiedUser = fullyQualifiedUser,
                User = user
            };
        }
    }
}
