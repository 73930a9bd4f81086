/*
 * Pairs a client id with a session id; ToString renders them as "ClientId:7(SessionId:abc)".
 */
namespace EduPro.Client.WebRtc
{
    public class ClientInstance
    {
        public int ClientId;
        public string SessionId;

        public override string ToString()
        {
            return string.Format("ClientId:{0}(SessionId:{1})", ClientId, SessionId);
        }
    }
}
