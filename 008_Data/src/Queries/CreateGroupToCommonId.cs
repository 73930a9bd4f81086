using Data.Models;
using System;
using System.Linq;

namespace Data.Queries {
    public class CreateGroupToCommonId : IQuery<CommonIdToGroup> {
        public long GroupId { get; }
        public DateTime Date { get; }

        public CreateGroupToCommonId(long groupId, DateTime? date = null) {
            GroupId = groupId;
            Date = date ?? DateTime.UtcNow;
        }

        public CommonIdToGroup Execute(ISession session) {
            return session.Query<CommonIdToGroup>(
                @"
                INSERT INTO GroupToCommonId (
                    GroupId,
                    DateOfRecord
                )
                VALUES (
                    @groupId,
                    @dateOfRecord
                );

                UPDATE
                    GroupToCommonId
                SET
                    CommonId = 1 + IFNULL((
                        SELECT
                            IFNULL(CommonId, 0)
                        FROM
                            GroupToCommonId
                        AS
                            Previous
                        WHERE
                            Previous.ID < last_insert_rowid()
                        ORDER BY
                            Previous.ID DESC
                        LIMIT 1
                    ), 0)
                WHERE
                    ID = last_insert_rowid();

                SELECT
                    *
                FROM
                    GroupToCommonId
                WHERE
                    ID = last_insert_rowid();
                ",
                new {
                    groupId = GroupId,
                    dateOfRecord = Date
                }
            ).First();
        }
    }
}
