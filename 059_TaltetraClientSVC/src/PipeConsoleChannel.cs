using System;
using System.IO;
using System.IO.Pipes;
using System.Reflection;
using System.Text;
using Client;
using EdPro.Client;
using log4net;

namespace TaltetraClientSVC
{
    /// <summary>
    /// The channel to the Taltetra application in each user session: its pipe "TaltetraNPU" + session id takes one
    /// UTF-8 message per connection and answers it before closing. Commands go through the batching sender first;
    /// what it refuses (DESKTOPSEND) is written at once.
    /// </summary>
    public class PipeConsoleChannel : IConsoleChannel
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        public const string PipePrefix = "TaltetraNPU";

        public IPipeMessageSender Batcher { get; set; }

        public string SendDirect(string sessionId, string message)
        {
            var pipe = PipePrefix + sessionId;
            if (Batcher != null && Batcher.SendMessage(new PipeMessage(message, pipe)))
            {
                return "";
            }
            return Write(pipe, message, 10000);
        }

        public ClientPipeResponse SendRequest(string sessionId, string message, int timeout = 30 * 1000)
        {
            return ClientPipeResponse.CreateResponse(Write(PipePrefix + sessionId, message, timeout));
        }

        public bool WritePipeMessage(PipeMessage message)
        {
            return Write(message.Pipe, message.Message, 10000) != null;
        }

        private static string Write(string pipe, string message, int timeout)
        {
            try
            {
                using (var client = new NamedPipeClientStream(".", pipe, PipeDirection.InOut))
                using (var reply = new MemoryStream())
                {
                    client.Connect(timeout);
                    var data = Encoding.UTF8.GetBytes(message);
                    client.Write(data, 0, data.Length);
                    client.CopyTo(reply);
                    return Encoding.UTF8.GetString(reply.ToArray());
                }
            }
            catch (Exception ex)
            {
                Log.InfoFormat("Pipe {0}: {1}", pipe, ex.Message);
                return null;
            }
        }
    }
}
