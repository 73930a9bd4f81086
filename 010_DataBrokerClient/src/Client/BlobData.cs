/*
 * Carries one binary payload together with its identifier, server identifier, type text and a
 * resized flag.
 */
using System;

namespace DataBrokerClient.Client
{
    public class BlobData
    {
        public string Id { get; set; }

        public string ServerID { get; set; }

        public byte[] Data { get; set; }

        public string Type { get; set; }

        public bool IsResized { get; set; }
    }
}
