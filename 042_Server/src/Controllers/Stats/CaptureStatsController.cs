/*
 * Exposes two authorised POST endpoints for capture statistics, which require the
 * advanced-reporting permission. Each passes the requesting user, the field to group by and the
 * filters to the capture aggregator service. The second also passes a time granularity, and both
 * wrap the service result as a successful response.
 */
using ConnectionServiceClient;
using Server.Services;
using SharedDataModels;
using ApiResponse = SharedDataModels.ApiResponse;
// ReSharper disable InconsistentNaming

namespace Server.Controllers.Stats
{
    public class CaptureStatsController
    {
        #region Service
        public ICaptureAggregatorService Service { get; }
        #endregion

        #region Constructors
        public CaptureStatsController(ICaptureAggregatorService service) => Service = service;
        #endregion


        #region Request Methods
        [ConnectionServicePost("stats/captures-grouping-count", 
            RequiresAuthorization = true,
            RequiredPermissions = new[] { FeaturePermission.HasAdvanceReporting })]
        public ApiResponse CountsByGrouping(RequestContext context, CaptureField grouping, CaptureFilters filters)
        {
            // The result is returned as the service gives it; this method adds no filtering.
            var data = Service.GroupByFieldAndCount(context.User, grouping, filters);

            return ApiResponse.Successful(data, "Success");
        }

        [ConnectionServicePost("stats/captures-grouping-count-with-granularity",
            RequiresAuthorization = true,
            RequiredPermissions = new[] { FeaturePermission.HasAdvanceReporting })]
        public ApiResponse CountsByGroupingWithGranularity(RequestContext context, CaptureField grouping, CaptureFilters filters, CaptureGroupingGranularity granularity)
        {
            var data = Service.GroupByFieldWithGranularityAndCount(context.User, grouping, filters, granularity);

            return ApiResponse.Successful(data, "Success");
        }
        #endregion
    }
}
