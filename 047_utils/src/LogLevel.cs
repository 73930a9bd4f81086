/*
 * Defines log categories as single bits that can be combined, plus alias names that map onto
 * existing categories.
 */
using System;
using System.Windows.Forms;

namespace utils
{
    /// <summary>
    /// With one bit per category, values combine with |: for example, Error | Comms is 2 + 32 = 34,
    /// and None (0) has no bits set.
    /// </summary>
    [Flags]
    public enum LogLevel : uint
    {
        None = 0,
        Verbose = 1,
        Error = 2,
        Serialize = 4,
        Backend = 8,
        UI = 16,
        Comms = 32,
        FileTransfer = 64,
        Impersonate = 128,
        // the names callers use for these levels
        l2 = Error, l4 = Serialize, l8 = Backend,
        /// <summary>
        /// Each alias has the same value as its target, so ToString or Enum.GetName may report an
        /// alias instead of the base name.
        /// </summary>
        ERROR = Error, error = Error, L_ERROR = Error, l_error = Error, SEVERE = Error,
        CRITICAL = Error, L_CRITICAL = Error, ESSENTIAL = Error,
        DEBUG = Verbose, Debug = Verbose, debug = Verbose, DEBUG1 = Verbose, DEBG = Verbose, DEBUG_LEVEL_2 = Verbose,
        l_debug = Verbose, L_DEBUG = Verbose, FINEST = Verbose, trace = Verbose, TRACE = Verbose,
        l_eventTrace = Verbose, l_scriptVerboseTrace = Verbose, l_startupLogic = Verbose, L_VERBOSE = Verbose,
        VERBOSE = Verbose, L_EXTRA = Verbose, INFO = Verbose, Information = Verbose, Normal = Verbose,
        /// <summary>
        /// Warning-style names share the Verbose bit, not the Error bit.
        /// </summary>
        WARN = Verbose, WARNING = Verbose, Warning = Verbose, l_warning = Verbose,
    }
}
