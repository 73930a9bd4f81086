/*
 * Packs several string messages into one BATCH message and parses such a payload back into its
 * parts. Each part is prefixed with its length as four hex digits, and the header carries the part
 * count. ExtractMessages checks the header, reads exactly that many length-prefixed parts, and
 * fails if characters are left over.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using log4net;

namespace Client
{
    public class MessageBatcher
    {
        public const string BatchCommand = "BATCH";

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public string BatchMessages(IEnumerable<string> messages)
        {
            try
            {
                // Any exception while building, such as from a null element, is logged and turned
                // into an empty string instead of propagating.
                return BuildMessage(messages.ToList());
            }
            catch (Exception ex)
            {
                Log.Error($"Exception while batching messages: {ex.Message}", ex);
                return string.Empty;
            }
        }

        private string BuildMessage(ICollection<string> messages)
        {
            var messageContent = string.Join(string.Empty, messages.Select(BuildSubMessage));
            // NOTE: The '\u0001' and '\u0002' characters below are format tokens
            return $"{BatchCommand}\u0001\u0001{messages.Count}\u0002{messageContent}";
        }

        private string BuildSubMessage(string messageType)
        {
            // X4 pads to at least four uppercase hex digits, so lengths 0 to 65535 (FFFF) fit the
            // fixed four-character field that Extract reads.
            return messageType.Length.ToString("X4") + messageType;
        }

        public List<string> ExtractMessages(string[] arguments, string data)
        {
            var count = ValidateBatchMessageHeader(arguments);
            // ToList forces the lazy Extract to run to the end here, so any format error throws
            // from this call and not during later enumeration.
            return Extract(count, data).ToList();
        }

        private IEnumerable<string> Extract(int count, string data)
        {
            var currentIndex = 0;

            for (var messageIndex = 0; messageIndex < count; messageIndex++)
            {
                ValidateThatThereAreRemainingMessages(data, currentIndex);

                // Tracing "0002AB0005HELLO" with count 2: "0002" gives 2, "AB" is taken and the
                // index reaches 6; "0005" gives 5, "HELLO" is taken and the index reaches 15,
                // equal to the length, so the final check passes.
                var length = ParseNextMessageLength(data, currentIndex, 4);

                currentIndex += 4;

                // Guards the Substring below: a declared length that runs past the end of data is
                // rejected with a readable message.
                if (currentIndex + length > data.Length)
                {
                    throw new InvalidOperationException("Unable to parse message");
                }

                yield return data.Substring(currentIndex, length);

                currentIndex += length;
            }

            ValidateThatThereAreNoRemainingMessages(data, currentIndex);
        }

        private static int ValidateBatchMessageHeader(IReadOnlyList<string> arguments)
        {
            // Batch messages must have exactly 3 arguments
            if (arguments.Count != 3)
            {
                throw new ArgumentException("There is an invalid amount of arguments - there must be three");
            }

            // The first argument must be a "BATCH" command
            if (!arguments[0].Equals(BatchCommand))
            {
                throw new ArgumentException("The first argument must be BATCH");
            }

            // The third argument must be an integer
            if (!int.TryParse(arguments[2], out int count))
            {
                throw new ArgumentException("The third argument is not a valid integer");
            }

            return count;
        }

        private static void ValidateThatThereAreRemainingMessages(string data, int currentIndex)
        {
            // We still have messages to parse but there are no characters left in the string
            if (currentIndex >= data.Length)
            {
                throw new InvalidOperationException("There is a higher message count than there are messages");
            }
        }

        private static void ValidateThatThereAreNoRemainingMessages(string data, int currentIndex)
        {
            // If we've reached the end of the string then there shouldn't be any more messages
            if (currentIndex != data.Length)
            {
                throw new InvalidOperationException("There are more message than specified");
            }
        }

        private static int ParseNextMessageLength(string data, int currentIndex, int headerLength)
        {
            // Substring throws ArgumentOutOfRangeException if fewer than four characters remain;
            // HexNumber accepts either letter case but no sign or 0x prefix.
            if (!int.TryParse(data.Substring(currentIndex, headerLength), System.Globalization.NumberStyles.HexNumber,
                              null, out int length))
            {
                throw new InvalidOperationException("Unable to parse message length");
            }
            return length;
        }
    }
}
