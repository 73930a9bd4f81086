using System.Collections.Generic;
using Data.Models;

namespace Data.Queries {
    public class GetUsersFromAccessibleCaptures : IQuery<IEnumerable<UserEntity>> {
        public IEnumerable<long> GroupIds { get; }

        public GetUsersFromAccessibleCaptures(IEnumerable<long> groupIds) {
            GroupIds = groupIds;
        }

        public IEnumerable<UserEntity> Execute(ISession session) {
            return session.Query<UserEntity>(@"
                SELECT DISTINCT ViolationLogs.User
                FROM ViolationLogs
                LEFT JOIN GroupToCommonId
                ON ViolationLogs.CommonID = GroupToCommonId.CommonId
                WHERE GroupId IN @groupIds",

                new {
                    groupIds = GroupIds
                });
        }
    }
}
