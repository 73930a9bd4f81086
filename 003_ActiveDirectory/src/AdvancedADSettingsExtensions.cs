/*
 * Builds DirectoryEntry objects from AdvancedActiveDirectorySettings, treating the settings as
 * enabled only when their ConnectionString is non-empty and applying their AuthenticationType when
 * enabled. Credentials pass through Nullify, which hands username and password to the entry only
 * when each is non-empty and not the redacted marker, and otherwise passes both as null.
 */
using System.DirectoryServices;
using GarneRo.Core;
using ActiveDirectory;
using TaltetraCommon;

namespace ActiveDirectory
{
    public static class AdvancedADSettingsExtensions
    {
        public static DirectoryEntry MakeEntry(this AdvancedActiveDirectorySettings settings, string username, string password)
        {
            return new DirectoryEntry(settings.ConnectionString, username.Nullify(password), password.Nullify(username), settings.AuthenticationType);
        }

        public static DirectoryEntry GetDirectoryEntry(this AdvancedActiveDirectorySettings settings, clsAdEntry thisEntry)
        {
            // The settings are not consulted; the path comes solely from the entry's LDAPpathname.
            return new DirectoryEntry(ADConnectionString.LDAPPrefix + thisEntry.LDAPpathname);
        }

        public static DirectoryEntry GetDirectoryEntry(this AdvancedActiveDirectorySettings settings, string path)
        {
            return GetDirectoryEntry(settings, path, null, null);
        }

        public static DirectoryEntry GetDirectoryEntry(this AdvancedActiveDirectorySettings settings, string path, string username, string password)
        {
            // When disabled the supplied credentials and authentication type are ignored entirely.
            return !settings.IsEnabled() ?
                new DirectoryEntry(path) :
                new DirectoryEntry(path, username.Nullify(password), password.Nullify(username), settings.AuthenticationType);
        }

        public static DirectoryEntry GetDirectoryEntry(this AdvancedActiveDirectorySettings settings)
        {
            return !settings.IsEnabled() ?
                new DirectoryEntry() :
                new DirectoryEntry("", null, null, settings.AuthenticationType);
        }

        public static string Nullify(this string item, string other)
        {
            // Each value is kept only if its partner is also usable, so the pair is nulled
            // together: ("svc", "") gives null for both.
            return !item.IsNullEmptyOrRedacted() && !other.IsNullEmptyOrRedacted()  ? item : null;
        }

        public static bool IsNullOrEmpty(this string item)
        {
            return string.IsNullOrEmpty(item);
        }

        public static bool IsNullEmptyOrRedacted(this string item)
        {
            return item.IsNullOrEmpty() || item == ADSettings.RedactedSetting;
        }
        public static bool IsEnabled(this AdvancedActiveDirectorySettings settings)
        {
            return !settings.ConnectionString.IsNullOrEmpty();
        }
    }
}
