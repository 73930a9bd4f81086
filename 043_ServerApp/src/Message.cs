using System;
using System.Collections.Generic;
using System.Linq;

namespace ServerApp
{
    public class Message
    {
        public const char CmdTag = (char)02;
        public const char ParamTag = (char)01;

        public string MessageToSend => $"{_command}{CmdTag}{ParametersToSend}";
        
        private readonly String _command;
        public String Command => _command;
        public IEnumerable<String> Parameters { get; }
        public String ParametersToSend => string.Join(ParamTag.ToString(), Parameters);

        public Message(String command, params String[] parameters)
        {
            _command = command;
            Parameters = parameters;
        }

        public Message(String command)
        {
            _command = command;
            Parameters = new List<string>();
        }

        public Message(String command, IEnumerable<String> parameters)
        {
            _command = command;
            Parameters = parameters;
        }

        public static string ExtractCommand(string message)
        {
            return message.Split(CmdTag)[0];
        }

        public static string[] ParseParameters(string messageParameters)
        {
            return messageParameters?.Split(ParamTag) ?? Array.Empty<string>();
        }

        public override string ToString()
        {
            return MessageToSend;
        }
    }
}
