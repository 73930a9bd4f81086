/*
 * Checks text against managed policies by two separate paths and joins their results, hashed
 * matches first. Enabled hashed inclusion items are matched as phrases against a salted hash of
 * the text's word index, built with each policy's own salt. Enabled encrypted items are decrypted,
 * and each term is passed with the lowercased text to a native matcher as null-terminated UTF-8
 * byte buffers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using Definitions;
using PolicyEngine.Indexing;

namespace PolicyEngine
{
    public class PolicyTester
    {
        private readonly IIndexer _indexer;
        /// <summary>
        /// Bytes reserved per char when sizing the native buffers.
        /// </summary>
        private const int Utf8MaxBytePerChar = 4;

        /// <summary>
        /// Takes two null-terminated byte strings; a nonzero return is read as a match.
        /// </summary>
        [DllImport("PlainTextMatcher.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern int IsMatch(byte[] toCompare, byte[] pattern);

        public PolicyTester()
            : this(new Indexer())
        {
        }

        public PolicyTester(IIndexer indexer)
        {
            _indexer = indexer;
        }

        private bool IsMatchWrap(string toCompare, string pattern)
        {
            // 1000 bytes cover strings of up to 249 chars (249*4+1 = 997); a longer string gets a
            // larger buffer allocated.
            var toCompareBuffer = new byte[1000];
            var patternBuffer= new byte[1000];
            PutStringBytesIntoBuffer(toCompare, ref toCompareBuffer);
            PutStringBytesIntoBuffer(pattern, ref patternBuffer);

            return IsMatch(toCompareBuffer, patternBuffer) != 0;
        }

        public IEnumerable<PolicyTesterResult> Test(IEnumerable<ManagedPolicy> managedPolicies, string text, Triggers trigger = Triggers.All)
        {
            var policiesList = managedPolicies.ToList();
            var hashedMatches = TestHashedPolicy(policiesList, text, trigger);
            var encryptedMatches = TestEncryptedPolicies(policiesList, text, trigger);
            // The hashed part is a lazy query, so its item search runs when the result is
            // enumerated, after the encrypted matching has already finished.
            return hashedMatches.Concat(encryptedMatches);
        }

        private IEnumerable<PolicyTesterResult> TestEncryptedPolicies(IEnumerable<ManagedPolicy> managedPolicies, string text, Triggers trigger)
        {
            var input = text.ToLower();
            var results = new List<PolicyTesterResult>();

            foreach (var managedPolicy in managedPolicies)
            {
                foreach (var item in managedPolicy.Items)
                {
                    // Every word of an item that passes this filter is cast to EncryptedString.
                    if (!item.HasTrigger(trigger) || !item.Enabled || item.TermType != TermType.Encrypted) continue;

                    foreach (var word in item.Words)
                    {
                        var pattern = ((EncryptedString) word).PlainText().ToLower();
                        if (IsMatchWrap(input, pattern))
                        {
                            // One result per matching term, so an item can appear more than once.
                            results.Add(new PolicyTesterResult(managedPolicy, item, pattern));
                        }
                    }
                }
            }

            return results;
        }

        private IEnumerable<PolicyTesterResult> TestHashedPolicy(IEnumerable<ManagedPolicy> managedPolicies, string text, Triggers trigger)
        {
            var hashedPolicies = managedPolicies
                .Where(policy => policy.HasHashedItems())
                .ToList();

            if (!hashedPolicies.Any()) 
                return new List<PolicyTesterResult>();

            // Periods become spaces so that words joined by a period are split apart before
            // indexing.
            var index = _indexer.Index(text.Replace(".", " "));

            // One HashedIndex is built per policy because the hashes depend on its salt; each item
            // yields at most one result.
            return from a in hashedPolicies.Select(
                    managedPolicy =>
                        new {managedPolicy, hashedIndex = new HashedIndex(index, managedPolicy.Salt)})
                from item in a.managedPolicy.Items
                where item.HasTrigger(trigger) && item.Enabled && item.TermType == TermType.Inclusion
                let result = a.hashedIndex.Search(item.Words)
                where result != null
                select new PolicyTesterResult(a.managedPolicy, item, result);
        }

        /// <summary>
        /// Example: 'abc' needs 3*4+1 = 13 bytes, the extra byte holding the terminator.
        /// </summary>
        private static int CalculateNullTerminatedUtf8BufferSize(string input)
        {
             return input.Length * Utf8MaxBytePerChar + 1;
        }

        private static void PutStringBytesIntoBuffer(string input, ref byte[] outputBytes)
        {
            EnsureBufferIsLargeEnough(input, ref outputBytes);
            var newBytes = Encoding.UTF8.GetBytes(input, 0, input.Length, outputBytes, 0);
            // GetBytes returns the number of bytes written, so the terminator lands right after
            // the encoded text.
            outputBytes[newBytes] = 0;
        }

        private static void EnsureBufferIsLargeEnough(string input, ref byte[] bufferBytes)
        {
            var bufferSize = CalculateNullTerminatedUtf8BufferSize(input);
            if (bufferBytes.Length < bufferSize)
            {
                bufferBytes = new byte[bufferSize];
            }
        }
    }
}
