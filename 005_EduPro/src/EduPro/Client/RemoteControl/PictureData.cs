namespace EduPro.Client.RemoteControl
{
    public class PictureData : PictureHeader, IRemoteControlMessage
    {
        public MessageHeader Header { get; set; }

        public byte[] Payload => Data.SubArray(SizeOfHeader, Header.Length);
        public int SizeOfPayload => Header.Length - SizeOfHeader;
        public int PayloadOffset => SizeOfHeader;
    }
}
