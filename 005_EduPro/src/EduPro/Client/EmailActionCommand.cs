/*
 * Appends a policy action's parameters to a capture log's violation email alert, but only when the
 * capture's severity matches the action's severity.
 */
using ApplicationDataDLL;
using Definitions;
using PolicyEngine;

namespace EduPro.Client
{
    public class EmailActionCommand : IActionCommand
    {
        private readonly PolicyAction _action;
        private readonly clsLog _captureLog;
        private readonly SeverityLevel _severityLevel;

        public EmailActionCommand(PolicyAction action, clsLog captureLog, SeverityLevel severityLevel)
        {
            _action = action;
            _captureLog = captureLog;
            _severityLevel = severityLevel;
        }
        
        public void Execute()
        {
            // The severity's name is compared with the action's severity string through
            // EquivalentTo, which is case-sensitive.
            if (_severityLevel.EquivalentTo(_action.SeverityLevel) == false)
            {
                return;
            }

            // This builds a semicolon-separated list: appending "A" to an empty alert gives "A",
            // and then appending "B" gives "A;B".
            if (string.IsNullOrEmpty(_captureLog.ViolationEmailAlert) == false)
            {
                _captureLog.ViolationEmailAlert += ";";
            }

            _captureLog.ViolationEmailAlert += _action.ActionParameters;
        }
    }
}
