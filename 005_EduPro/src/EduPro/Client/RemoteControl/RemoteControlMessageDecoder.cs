/*
 * Decodes the 8-byte message header and wraps a message body in its typed message class.
 */
using System;

namespace EduPro.Client.RemoteControl
{
    public class RemoteControlMessageDecoder
    {
        /// <summary>
        /// The length field minus 4 is the body size to read next, so a field of 16 gives 12. A
        /// field below 4 gives a negative length, which the relay rejects.
        /// </summary>
        public static MessageHeader DecodeHeader(byte[] data)
        {
            return new MessageHeader
            {
                Length = BitConverter.ToInt32(data, 0) - 4,
                Type = (MessageType) BitConverter.ToUInt32(data, 4),
            };
        }

        public static IRemoteControlMessage DecodeMessage(MessageHeader header, byte[] data)
        {
            switch (header.Type)
            {
                case MessageType.PictureData:
                    return new PictureData {Data = data, Header = header};
                case MessageType.ConnectionId:
                    return new ConnectionId {Header = header, Data = data};
                default:
                    return new UnknownMessageType();
            }
        }
    }
}
