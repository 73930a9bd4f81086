/*
 * Reports the sizes of data sent on a connection as a list of integers, together with that
 * connection's id.
 */
using System.Collections.Generic;

namespace EduPro.Client.RemoteControl
{
    public interface IDataUseageReporter
    {
        void ReportDataSent(List<int> bytesUsed, string connectionId);
    }
}
