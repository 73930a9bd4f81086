using System.Collections.Generic;
using System.Linq;
using Data.Models;

namespace Data.Queries {
    public class HasAccessToCapture : IQuery<bool> {
        public long CaptureId { get; }
        public IEnumerable<long> GroupIds { get; }

        public HasAccessToCapture(long captureId, IEnumerable<long> groupIds) {
            CaptureId = captureId;
            GroupIds = groupIds;
        }

        public bool Execute(ISession session) {
            return session.Query<Capture>(@"
                    SELECT
                        ViolationLogs.ID
                    FROM
                        ViolationLogs
                    LEFT JOIN
                        GroupToCommonId
                    ON
                        ViolationLogs.CommonId = GroupToCommonId.CommonId
                    WHERE
                        ViolationLogs.ID = @CaptureId
                    AND
                        GroupToCommonId.GroupId in @GroupIds
                ",
                new {
                    CaptureId,
                    GroupIds
                }).Any();
        }
    }
}
