/*
 * Turns a server event into a sequence of framed binary chunks ready to send. Build serializes the
 * event to JSON, encodes it as UTF-8, compresses it and splits the compressed bytes into pieces of
 * at most the configured chunk size. Each piece is prefixed with its own header carrying the chunk
 * index, the total count, one message id shared by all chunks and the event's filter id.
 */
using GarneRo.Core.Extensions;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace ConnectionServiceClient
{
    public class ServerEventMessage
    {
        public string Id { get; set; }
        public int Length { get; set; }

        public IEnumerable<byte[]> Chunks { get; set; }
    }

    public class ServerEventMessageBuilder : IServerEventMessageBuilder
    {
        private readonly ICompressor _compressor;
        private readonly ISerializer _serializer;
        private readonly int _chunkSize;
        private readonly IMessageIdProvider _messageIdProvider;

        public ServerEventMessageBuilder(ICompressor compressor, ISerializer serializer, int chunkSize, IMessageIdProvider messageIdProvider)
        {
            _messageIdProvider = messageIdProvider;
            _compressor = compressor;
            _serializer = serializer;
            _chunkSize = chunkSize;
        }

        public ServerEventMessage Build(ServerEvent serverEvent)
        {
            var json = _serializer.SerializeObject(serverEvent);
            var bytes = _compressor.Compress(Encoding.UTF8.GetBytes(json));

            // Materialized so the total chunk count is known before headers are written; e.g. 2500
            // compressed bytes with a chunk size of 1000 give chunks 0, 1 and 2 of 1000, 1000 and
            // 500 bytes, each with TotalChunks 3.
            var chunks = ChunkParts(bytes).ToArray();
            var messageId = _messageIdProvider.GetId();
            var fullBinaryMessage = chunks.Select((chunk, i) => BuildHeaderWithPayload(i, chunks.Length, messageId, serverEvent.FilterId, chunk)).ToList();

            // Length counts header bytes as well as payload, summed over all chunks; empty
            // compressed output yields zero chunks and a length of zero.
            return new ServerEventMessage
            {
                Id = messageId,
                Length = fullBinaryMessage.Sum(c => c.Length),
                Chunks = fullBinaryMessage
            };
        }

        private IEnumerable<byte[]> ChunkParts(byte[] bytes)
        {
            var currentIndex = 0;
            var bytesRemaining = bytes.Length;

            while (bytesRemaining > 0)
            {
                var chunkLength = Math.Min(_chunkSize, bytesRemaining);
                var chunkBytes = new byte[chunkLength];

                Array.Copy(bytes, currentIndex, chunkBytes, 0, chunkBytes.Length);

                bytesRemaining -= chunkLength;
                currentIndex += chunkLength;

                yield return chunkBytes;
            }
        }

        private static byte[] BuildHeaderWithPayload(int chunk, int maxChunks, string id, string filterId, byte[] payload)
        {
            var serverEventHeader = new ServerEventHeader
            {
                Chunk = chunk,
                TotalChunks = maxChunks,
                MessageId = id,
                FilterId = filterId
            };

            var headerJson = Encoding.UTF8.GetBytes(serverEventHeader.ToJson(Formatting.None));

            // Frame layout: the UTF-8 marker text HEADER, the header JSON length as a 4-byte
            // integer in the machine's byte order, the header JSON, then the payload.
            return new List<byte[]>
            {
                Encoding.UTF8.GetBytes("HEADER"),
                BitConverter.GetBytes(headerJson.Length),
                headerJson,
                payload
            }.SelectMany(b => b).ToArray();
        }
    }
}
