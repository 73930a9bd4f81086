/*
 * Lists the feature permissions as enum members, valued from zero in declaration order.
 */
namespace ConnectionServiceClient
{
    public enum FeaturePermission
    {
        LogViewerRead,
        LogViewerFullAccess,
        ResourceGraphs,
        LogOn,
        HasMultipleUsers,
        ManageAllClients,
        AccessSupportAssist,
        HasAdvanceReporting
   }
}
