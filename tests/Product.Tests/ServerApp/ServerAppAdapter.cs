using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows.Forms;
using ApplicationDataDLL;
using ServerApp;
using Message = ServerApp.Message;

namespace Product.Tests.ServerApp
{
    // The console's side of the option pages for the tests: it keeps each message it is handed and answers it the way the
    // server's handler for that command does (command, CmdTag, parameters split by ParamTag); a command without one answers "OK".
    public class ServerAppAdapter : IServerAppAdapter
    {
        public readonly List<string> Sent = new List<string>();
        public readonly Dictionary<string, Func<string[], string>> Handlers = new Dictionary<string, Func<string[], string>>();
        public DialogResult DialogAnswer = DialogResult.Yes;

        public clsTaltetraSettings TaltetraSettings { get; } = new clsTaltetraSettings();

        public string GetPhrase(string englishPhraseToTranslate, params string[] variables) => string.Format(englishPhraseToTranslate, variables);

        public string SendMessageToServer(string message)
        {
            lock (Sent) Sent.Add(message);
            var parts = message.Split(Message.CmdTag);
            return Handlers.TryGetValue(Message.ExtractCommand(message), out var handler)
                ? handler(parts.Length > 1 ? Message.ParseParameters(parts[1]) : new string[0])
                : "OK";
        }

        public string SendMessageToServer(Message message) => SendMessageToServer(message.MessageToSend);

        public Task<string> SendMessageToServerAsync(Message message) => Task.FromResult(SendMessageToServer(message));

        public DialogResult ShowMessageDialog(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon) => DialogAnswer;

        public string[] SentCommands
        {
            get { lock (Sent) return Sent.ConvertAll(Message.ExtractCommand).ToArray(); }
        }
    }
}
