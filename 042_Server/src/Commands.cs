/*
 * Maps the upper-case wire text of three commands to CommandName values.
 */
using System.Collections.Generic;

namespace Server
{
    public class Commands
    {
        private static readonly Dictionary<string, CommandName> CommandToCommandName =
            new Dictionary<string, CommandName>
            {
                {"MYOPENWINDOWS", CommandName.MyOpenWindows},
                {"SENDOPENWINDOWS", CommandName.SendOpenWindows},
                {"SENDSESSIONHISTORY", CommandName.SendSessionHistory}
            };

        public static CommandName GetCommandNameFromCommand(string command)
        {
            // Matching uses the dictionary's default case-sensitive comparer, so 'myopenwindows'
            // or any unmapped text returns Unknown instead of reaching the indexer, which would
            // throw.
            if (!CommandToCommandName.ContainsKey(command))
            {
                return CommandName.Unknown;
            }
            return CommandToCommandName[command];
        }
    }
}
