/*
 * Declares four constant lowercase route names, so code using these routes shares one spelling of
 * each.
 */
namespace Client.CloudBroadcast
{
    public static class Routing
    {
        public const string ThumbnailControl = "thumbnail";
        public const string RemoteControl = "remotecontrol";
        public const string SpecialKeypress = "specialkeypress";
        public const string BroadcastImage = "broadcastimage";
    }
}
