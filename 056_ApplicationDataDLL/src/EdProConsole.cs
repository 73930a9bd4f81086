using System;
using System.Linq;
using Definitions;

namespace ApplicationDataDLL.EdPro.Console
{
    /// <summary>The console features whose use the access rights decide.</summary>
    public enum FeatureName
    {
        ClientActivityControl_ShowThumbnails,
        ClientActivityControl_ShowThumbnails_Student_Clients,
        ClientActivityControl_ShowThumbnails_Staff_Clients,
        LockScreens,
        LockScreenContextMenu,
        DisableInternet,
        EnableInternet,
        InternetBanFromContextMenu,
        AddToGroupContextMenu,
        AdHocContextMenu,
        SendMessages,
        ResetUserPassword,
    }

    /// <summary>Why a feature was refused (empty Reason where it is allowed), with the text's translation id.</summary>
    public class FeatureAccessResult
    {
        public string Reason { get; set; } = "";
        public string TranslationId { get; set; } = "";
    }

    /// <summary>Decides whether a console user's access rights let them use a feature.</summary>
    public static class FeatureAccess
    {
        /// <summary>The features a user of the basic console has: watching the clients.</summary>
        private static readonly FeatureName[] BasicConsoleFeatures =
        {
            FeatureName.ClientActivityControl_ShowThumbnails,
            FeatureName.ClientActivityControl_ShowThumbnails_Student_Clients,
            FeatureName.ClientActivityControl_ShowThumbnails_Staff_Clients,
        };

        /// <param name="translate">Turns the reason's text into the user's language.</param>
        /// <param name="builtInGroupType">Whether the feature acts through the built-in user or computer groups.</param>
        public static FeatureAccessResult IsAllowedToAccessFeatureCloudTranslatable(clsAccessRight2 accessRights,
            FeatureName feature, Func<string, string> translate, GroupType builtInGroupType)
        {
            if (accessRights == null)
                return Refused(translate("No access rights found"), "ed-pro.errors.access-rights.no-access-rights-found");

            if (accessRights.FullAccess)
                return new FeatureAccessResult();

            if (accessRights.BasicConsole && !BasicConsoleFeatures.Contains(feature))
                return Refused(translate("This feature is not available in the basic console"), "ed-pro.errors.access-rights.basic-console");

            return new FeatureAccessResult();
        }

        private static FeatureAccessResult Refused(string reason, string translationId)
        {
            return new FeatureAccessResult { Reason = reason, TranslationId = translationId };
        }
    }
}
