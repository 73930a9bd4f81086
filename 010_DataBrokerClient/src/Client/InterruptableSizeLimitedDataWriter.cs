using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using log4net;

namespace DataBrokerClient.Client
{
    public class InterruptableSizeLimitedDataWriter : ISizeLimitedDataWriter
    {
        protected static readonly ILog Log = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
        private const int TrailingClosingBracketOverhead = 1;
        protected int MaxMessageSize;
        protected int MaxChunkSize;

        protected DateTime Begin;

        protected readonly Queue<Func<Stream, bool>> StreamQueue;
        private readonly IPagingDataSerializer _dataProvider;
        private readonly ITimeChecker _checker;

        private int MaxDataBytesToStream => MaxMessageSize - TrailingClosingBracketOverhead;

        public long NoOfBytesWritten { get; private set; }
        public bool Finished => StreamQueue.Count == 0; 

        public InterruptableSizeLimitedDataWriter(int maxMessageSize, int maxChunkSize, IPagingDataSerializer dataSerializer, ITimeChecker checker)
        {
            MaxMessageSize = maxMessageSize;
            MaxChunkSize = maxChunkSize;
            Begin = DateTime.Now;
            _dataProvider = dataSerializer;
            _checker = checker;
            StreamQueue = new Queue<Func<Stream, bool>>();
            _checker.Start();
        }

        public void PushData(Stream stream)
        {
            try
            {
                StreamQueue.ExecuteUntilInterrupted(stream);
            }
            catch (System.Net.WebException)
            {
                Log.Info("Task was cancelled");
                StreamQueue.Clear();
            }
            catch (Exception ex)
            {
                Log.Error("Exception sending data to stream:\n", ex);
                StreamQueue.Clear();
            }
        }

        protected bool SendDataToStream(Stream stream)
        {
            string nextData;
            var initialBytes = NoOfBytesWritten;
            while ((nextData = _dataProvider.Next()) != null)
            {
                var dataInBytes = nextData.ToUtf8();
                if (_checker.IsTimedOut())
                {
                    Log.InfoFormat("Time limit exceede, truncating response");
                    return true;
                }
                if (NoOfBytesWritten + dataInBytes.Length > MaxDataBytesToStream)
                {
                    Log.InfoFormat("Data limit exceeded, truncating response");
                    return true;
                }

                WriteBytes(stream, dataInBytes);

                if (NoOfBytesWritten - initialBytes > MaxChunkSize)
                {
                    return false;
                }
            }
            return true;
        }

        protected void WriteBytes(Stream stream, byte[] data)
        {
            stream.Write(data, 0, data.Length);
            stream.Flush();
            NoOfBytesWritten += data.Length;
        }
    }
}
