namespace Client
{
    public interface IPipeMessageSender
    {
        bool SendMessage(PipeMessage message);
    }
}
