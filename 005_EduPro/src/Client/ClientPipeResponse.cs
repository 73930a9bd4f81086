/*
 * Turns the raw text returned over a pipe into a success or error result.
 */
using GarneRo.Core.Extensions;

namespace Client
{
    public class ClientPipeResponse
    {
        public bool Success { get; set; }
        public string Data { get; set; }
        public string Error { get; set; }

        public static ClientPipeResponse CreateResponse(string data)
        {
            // ConsoleChannel.MakeRequest passes null here when no session matches, which yields
            // the "Invalid response" error.
            if (data.IsNullOrEmpty())
            {
                return new ClientPipeResponse
                {
                    Success = false,
                    Error = "Invalid response"
                };
            }
            // Only the exact text "Shutting Down" is treated as an error; any other non-empty text
            // counts as success, with the text as Data.
            if (data == "Shutting Down")
            {
                return new ClientPipeResponse
                {
                    Success = false,
                    Error = data
                };
            }
            return new ClientPipeResponse
            {
                Success = true, 
                Data = data
            };
        }
    }
}
