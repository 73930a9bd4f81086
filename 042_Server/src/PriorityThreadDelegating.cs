/*
 * Runs a received-message handler in one of two ways. Commands in the high-priority list get a new
 * thread at highest priority; everything else goes through MessageTask.RunReceived. A null handler
 * is ignored.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace Server
{
    public static class PriorityThreadDelegating
    {
        private static readonly List<string> HighPriorityMessages = new List<string>
        {
            "DESKTOPSEND"
        };

        public static void DelegateToThread(Action method, string command)
        {
            if (method == null)
            {
                //Just bail if this is null for some reason.
                return;
            }

            if(MessageRequiresHighPriorityThread(command))
            {
                // Each such message gets its own thread, and the call returns without waiting for
                // it to finish.
                var thread = new Thread(method.Invoke)
                {
                    Priority = ThreadPriority.Highest
                };
                thread.Start();
                return;
            }
            MessageTask.RunReceived(method);
        }

        private static bool MessageRequiresHighPriorityThread(string command)
        {
            // List.Contains compares strings exactly, so only 'DESKTOPSEND' in that exact case
            // qualifies.
            return HighPriorityMessages.Contains(command);
        }

    }
}
