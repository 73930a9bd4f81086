/*
 * Treats a picture message body as a 12-byte picture header followed by Header.Length - 12 payload
 * bytes; for example, a length of 1012 gives 1000 bytes from offset 12.
 */
namespace EduPro.Client.RemoteControl
{
    public class PictureData : PictureHeader, IRemoteControlMessage
    {
        public MessageHeader Header { get; set; }

        public byte[] Payload => Data.SubArray(SizeOfHeader, SizeOfPayload);
        public int SizeOfPayload => Header.Length - SizeOfHeader;
        public int PayloadOffset => SizeOfHeader;
    }
}
