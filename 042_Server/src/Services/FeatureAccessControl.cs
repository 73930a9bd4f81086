/*
 * Turns the result of the shared feature-access check into an ApiResponse: a missing record or any
 * non-empty reason gives a failure with its translation id, and anything else gives success.
 */
using ApplicationDataDLL;
using Definitions;
using ApplicationDataDLL.EdPro.Console;
using ConnectionServiceClient;

namespace Server.Services
{
    public class FeatureAccessControl
    {
        public static ApiResponse IsAllowedAccess(clsAccessRight2 accessRights, FeatureName feature, GroupType builtInGroupType)
        {
            if (accessRights == null) return ApiResponse.Failure("No access rights found", "ed-pro.errors.access-rights.no-access-rights-found");

            // The identity function is passed as the string-mapping argument, so the strings come
            // back unchanged.
            var result = FeatureAccess.IsAllowedToAccessFeatureCloudTranslatable(accessRights, feature, s => s, builtInGroupType);

            if (!string.IsNullOrEmpty(result.Reason))
            {
                // "<BR>" markers are removed from the reason before it is returned.
                return ApiResponse.Failure(result.Reason.Replace("<BR>", ""), result.TranslationId);
            }

            return ApiResponse.Successful();
        }
    }
}
