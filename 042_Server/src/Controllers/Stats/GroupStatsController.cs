/*
 * One authorised GET endpoint, requiring the multiple-users permission, that returns the number of
 * entries in the group list.
 */
using ApplicationDataDLL;
using ConnectionServiceClient;
using SharedDataModels;
using ApiResponse = SharedDataModels.ApiResponse;
// ReSharper disable InconsistentNaming

namespace Server.Controllers.Stats
{
    public class GroupStatsController
    {
        #region Groups
        private IClsGroups Groups { get; }
        #endregion

        #region Constructors
        public GroupStatsController(IClsGroups groups) => Groups = groups;
        #endregion


        #region Request Methods
        [ConnectionServiceGet("stats/group-count",
            RequiresAuthorization = true,
            RequiredPermissions = new[] { FeaturePermission.HasMultipleUsers })]
        public ApiResponse GetGroupsCount() => ApiResponse.Successful(Groups.CopyOfGroupList.Count, "Success");
        #endregion
    }
}
