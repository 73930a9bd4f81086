using System;
using System.Linq;

namespace ServerApp
{
    public class Response
    {
        private readonly String[] _data;

        public Response(params String[] responseData)
        {
            _data = responseData;
        }

        public String ResponseToSend => string.Join(Message.ParamTag.ToString(), _data) ?? "";

        public static string[] Parse(String responseData)
        {
            return responseData?.Split(Message.ParamTag) ?? Array.Empty<string>();
        }

        public override string ToString()
        {
            return ResponseToSend;
        }
    }
}
