/*
 * Writes a capture's status, severity and notes back to its ViolationLogs row, matched by Id.
 */
using Data.Models;

namespace Data.Queries.Captures
{
    public class UpdateCapture : IQuery<bool>
    {
        public CaptureWithOrigin Capture { get; }

        public UpdateCapture(CaptureWithOrigin capture)
        {
            Capture = capture;
        }

        public bool Execute(ISession session)
        {
            // Other columns are left untouched, and an Id with no row changes nothing. The
            // anonymous object takes its member names from the Capture properties, which match the
            // @ names in the SQL.
            session.Query<object>(@"
                UPDATE
                    ViolationLogs
                SET
                    ViolationStatus = @ViolationStatus,
                    Severity = @Severity,
                    Notes = @Notes
                WHERE
                    ID = @Id",
                new { Capture.ViolationStatus, Capture.Severity, Capture.Notes, Capture.Id });

            // Returns true whenever the call above returns, without checking how many rows
            // changed.
            return true;
        }
    }
}
