namespace Client
{
    public class PipeMessage
    {
        public PipeMessage(string message, string pipe)
        {
            Message = message;
            Pipe = pipe;
        }

        public string Message { get; }
        public string Pipe { get; }
    }
}
