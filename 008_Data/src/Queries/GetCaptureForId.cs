using Data.Models;
using System.Linq;

namespace Data.Queries {
    public class GetCaptureForId : IQuery<Capture> {
        public long CaptureId { get; }

        public GetCaptureForId(long captureId) {
            CaptureId = captureId;
        }

        public Capture Execute(ISession session) {
            return session.Query<Capture>(
                @"
                SELECT
                    *
                FROM
                    ViolationLogs
                WHERE
                    ID = @CaptureId
                ",
                new {
                    CaptureId
                }
            ).FirstOrDefault();
        }
    }
}
