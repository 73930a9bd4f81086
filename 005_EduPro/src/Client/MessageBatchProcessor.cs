using GarneRo.Core.Messaging;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using log4net;

namespace Client
{
    /// <summary>
    /// Given a source of messages, it:
    /// 1. Enqueues them periodically
    /// 2. Batches them up given some rules
    /// 3. Forwards them on to an inner IPipeMessageSender
    /// </summary>
    public class MessageBatchProcessor : IPipeMessageSender
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly ConcurrentQueue<PipeMessage> _messageQueue = new ConcurrentQueue<PipeMessage>();
        private readonly IPipeMessageSender _innerSender;
        private readonly MessageBatcher _batcher = new MessageBatcher();
        private bool _reportedABreachOnLastCheck;
        private const int QueueLoggingThreshold = 100;

        public MessageBatchProcessor(
            IPipeMessageSender innerSender,
            int processPeriodMsDefault = 250, 
            int maxBatchedMessagesDefault = 25,
            int maxMessageLengthDefault = 65535)
        {
            _innerSender = innerSender;

            LastProcessedTime = DateTime.MinValue;

            var processPeriodMs = ConfigurationUtilities.ReadIntConfig("ClientMessageBatching-ProcessPeriodMs",     processPeriodMsDefault);
            ProcessPeriod       = TimeSpan.FromMilliseconds(processPeriodMs);            
            MaxBatchedMessages  = ConfigurationUtilities.ReadIntConfig("ClientMessageBatching-MaxBatchedMessages", maxBatchedMessagesDefault);
            MaxMessageLength    = ConfigurationUtilities.ReadIntConfig("ClientMessageBatching-MaxMessageLength",   maxMessageLengthDefault);
            
            Log.Info($"MessageBatchProcessor initialised with ProcessPeriod: {ProcessPeriod.TotalMilliseconds}ms, MaxBatchedMessages: {MaxBatchedMessages}, MaxMessageLength: {MaxMessageLength}");
        }

        public int MaxMessageLength { get; }
        public int QueuedMessageCount { get { return _messageQueue.Count; } }
        public DateTime LastProcessedTime { get; private set; }
        public TimeSpan ProcessPeriod { get; }
        public int MaxBatchedMessages { get; }

        //Pushes a PipeMessage onto the queue to be batched later
        public bool SendMessage(PipeMessage pipeMessage)
        {
            if (IsPipeMessageValid(pipeMessage))
            {
                _messageQueue.Enqueue(pipeMessage);

                CheckForThresholdBreach();

                return true;
            }
            return false;
        }

        private static bool IsPipeMessageValid(PipeMessage pipeMessage)
        {
            if (pipeMessage == null)
            {
                Log.Error($"MessageBatchProcessor received a null message");
                return false;
            }
            if (pipeMessage.Message == null)
            {
                Log.Error($"MessageBatchProcessor received a message with a null contents");
                return false;
            }
            if (pipeMessage.Pipe == null)
            {
                Log.Error($"MessageBatchProcessor received a message with a null pipe");
                return false;
            }
            return true;
        }

        // This will be called by a MessageBatchThread when we've been told we need to check the queue
        public void Process(DateTime currentTime)
        {
            var hasProcessPeriodElapsed = HasProcessPeriodElapsed(currentTime);
            var hasMaxBatchedMessagesBeenExceeded = HasMessageCountExceededMaxBatchedMessages();
            if (hasProcessPeriodElapsed || hasMaxBatchedMessagesBeenExceeded)
            {
                var batchableMessages = GetBatchableMessages();

                CheckForThresholdContainment();

                if (batchableMessages.Any())
                {
                    var pipeMessages = batchableMessages
                        .GroupBy(m=> m.Pipe, m => m.Message)
                        .SelectMany(BuildBatchedPipeMessage);

                    foreach (var pipeMessage in pipeMessages)
                    {
                        _innerSender.SendMessage(pipeMessage);
                    }
                }

                LastProcessedTime = currentTime;
            }
        }

        // A PipeMessage contains a destination property - when creating new PipeMessages we must ensure that the destination
        // is also taken into account
        private IEnumerable<PipeMessage> BuildBatchedPipeMessage(IGrouping<string, string> group)
        {
            var pipe = group.Key;
            var batchingMessages = new List<string>();
            foreach (var message in group)
            {
                // Messages over MaxMessageLength need to be sent in their own message
                // The way the desktop python client handles message batches does not support concurrency, meaning 
                // the client will finish reading the batch message earlier than the client will finish processing the larger message.
                if (message.Length > MaxMessageLength)
                {
                    if (batchingMessages.Any())
                    {
                        yield return new PipeMessage(_batcher.BatchMessages(batchingMessages), pipe);
                        batchingMessages.Clear();
                    }

                    yield return new PipeMessage(message, pipe);
                    continue;
                }
                
                batchingMessages.Add(message);
            }

            if (batchingMessages.Any())
            {
                yield return new PipeMessage(_batcher.BatchMessages(batchingMessages), pipe);
            }
        }
        
        private bool HasMessageCountExceededMaxBatchedMessages()
        {
            return _messageQueue.Count >= MaxBatchedMessages;
        }

        private bool HasProcessPeriodElapsed(DateTime currentTime)
        {
            return LastProcessedTime + ProcessPeriod < currentTime;
        }

        // Build a list of messages for batching
        private IList<PipeMessage> GetBatchableMessages()
        {
            var pipeMessages = new List<PipeMessage>();
            while (pipeMessages.Count < MaxBatchedMessages)
            {
                if (_messageQueue.Count == 0)
                {
                    break;
                }
                
                if (_messageQueue.TryDequeue(out PipeMessage message))
                {
                    pipeMessages.Add(message);
                }
            }
            return pipeMessages;
        }

        private bool QueuedMessagesAreAMultipleOfMaxAllowed()
        {
            return _messageQueue.Count % 1000 == 0;
        }

        // To suppress log flooding, we report on the first time we go above QueueLoggingThreshold. 
        // We will only log again when the number of queued messages is %1000 -- we log this to report that we are still above the threshold.
        private void CheckForThresholdBreach()
        {
            if (_messageQueue.Count <= QueueLoggingThreshold) return;
            if (!QueuedMessagesAreAMultipleOfMaxAllowed()) return;

            _reportedABreachOnLastCheck = true;

            Log.WarnFormat($"MessageBatchProcessor - Number of queued messages has exceeded {QueueLoggingThreshold}. There are {_messageQueue.Count} pending.");
        }

        // We report when we go back below the QueueLoggingThreshold if CheckForThresholdBreach was called at some point and we were above.
        private void CheckForThresholdContainment()
        {
            if (_messageQueue.Count > QueueLoggingThreshold) return;
            if (!_reportedABreachOnLastCheck) return;
            
            _reportedABreachOnLastCheck = false;

            Log.WarnFormat($"MessageBatchProcessor - Number of queued messages has dropped below {QueueLoggingThreshold}. There are {_messageQueue.Count} pending.");
        }
    }
}
