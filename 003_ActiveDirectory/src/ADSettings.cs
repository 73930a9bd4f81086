/*
 * Builds, tests and configures DirectoryEntry objects for Active Directory from stored settings. A
 * connection comes either from an advanced connection string, which takes priority when non-empty,
 * or from a server and domain passed through ADConnectionString to form an LDAP path.
 * GetDirectoryEntry attaches credentials only when both are usable. Test methods bind by running
 * one search and report success as a boolean, logging either outcome. Settings objects are also
 * filled from an ADConnectionString or a positional message, and OU names are parsed from LDAP
 * paths with an escape-aware splitter.
 */
using ApplicationDataDLL;
using GarneRo.Core;
using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.DirectoryServices.ActiveDirectory;
using System.Linq;
using System.Reflection;
using log4net;

namespace ActiveDirectory
{
    public static class ADSettings
    {
        /// <summary>
        /// Marker treated as no credential: a username or password equal to it makes
        /// GetDirectoryEntry and Nullify fall back to binding without explicit credentials.
        /// </summary>
        public const string RedactedSetting = "OBSOLETE_DO_NOT_USE";
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public static void ExtractADSettings(clsTaltetraSettings settings, ADConnectionString adConnectionString)
        {
            settings.ActiveDirectoryComputer = adConnectionString.ServerName;
            settings.ActiveDirectoryDomain = adConnectionString.Domain;
            settings.ActiveDirectoryUseFQDN = adConnectionString.IsFQDN;
        }

        /// <summary>
        /// The message is positional: domain, computer, username, password, then booleans for
        /// mobile sync, FQDN use and iOS logon. Fewer than seven items throws from ElementAt, and a
        /// boolean item other than "true" or "false" in any case throws from bool.Parse, after
        /// earlier fields were already assigned.
        /// </summary>
        public static void ExtractSettingsFromMessage(clsTaltetraSettings settings, IEnumerable<string> message)
        {
            var messageAsList = message.ToList();
            settings.ActiveDirectoryDomain = messageAsList.ElementAt(0);
            settings.ActiveDirectoryComputer = messageAsList.ElementAt(1);
            settings.ActiveDirectoryUsername = messageAsList.ElementAt(2);
            settings.ActiveDirectoryPassword = messageAsList.ElementAt(3);
            settings.MobileDevicesSyncWithActiveDirectory = bool.Parse(messageAsList.ElementAt(4));
            settings.ActiveDirectoryUseFQDN = bool.Parse(messageAsList.ElementAt(5));
            settings.LogonIOSDevices = bool.Parse(messageAsList.ElementAt(6));
        }

        public static bool TestADSettings(clsTaltetraSettings settings)
        {
            return TestADSettings(settings.ActiveDirectoryComputer, settings.ActiveDirectoryDomain, settings.ActiveDirectoryUsername, settings.ActiveDirectoryPassword);
       }

        public static bool TestADSettings(string serverName, string domainName, string username, string password)
        {
            // The entry is disposed once the test returns.
            using (var entry = DirectoryEntryFromServerAndDomain(serverName, domainName, username, password))
            {
                return TestAD(entry);
            }
        }

        /// <summary>
        /// Creating a DirectoryEntry does not contact the server; FindOne forces the bind and
        /// query, so any connection or credential failure surfaces here as an exception, which is
        /// logged and turned into false. The search result itself is not used.
        /// </summary>
        private static bool TestAD(DirectoryEntry entry)
        {

            try
            {
                //If we can read this object, we can query AD.
                var searcher = new DirectorySearcher(entry) { Filter = "(objectCategory=group)" };
                var searchResult = searcher.FindOne();

                Log.InfoFormat("Successfully connected to LDAP: {0} with AuthFlags:[{1}]", entry.Path, entry.AuthenticationType);
                return true;
            }
            catch (Exception ex)
            {
                Log.ErrorFormat("Failed to connect to LDAP: {0} with AuthFlags:[{1}]\r\n{2}", entry.Path, entry.AuthenticationType, ex);
                return false;
            }
        }

        public static bool TestADSettings(clsTaltetraSettings taltetraSettings, AdvancedActiveDirectorySettings advancedActiveDirectorySettings)
        {
            using (var entry = advancedActiveDirectorySettings.MakeEntry(taltetraSettings.ActiveDirectoryUsername, taltetraSettings.ActiveDirectoryPassword))
            {
                return TestAD(entry);
            }
        }

        public static DirectoryEntry DirectoryEntryFromSettings(clsTaltetraSettings settings)
        {
            // A non-empty advanced connection string wins; otherwise the path is built from
            // computer and domain. A null AdvancedActiveDirectorySettings counts as empty.
            return string.IsNullOrEmpty(settings.AdvancedActiveDirectorySettings?.ConnectionString) ?
                DirectoryEntryFromServerAndDomain(settings.ActiveDirectoryComputer, settings.ActiveDirectoryDomain, settings.ActiveDirectoryUsername, settings.ActiveDirectoryPassword) :
                settings.AdvancedActiveDirectorySettings.MakeEntry(settings.ActiveDirectoryUsername, settings.ActiveDirectoryPassword);
        }

        public static DirectoryEntry DirectoryEntryFromServerAndDomain(string serverName, string domainName, string username,
            string password)
        {
            return GetDirectoryEntry(new ADConnectionString(serverName.SanitiseLDAPServerName(), domainName).LDAPConnectionString, username, password);
        }

        public static DirectoryEntry DirectoryEntryFromSettings(string serverName, string domainName, string username,
            string password, AdvancedActiveDirectorySettings settings)
        {
            return string.IsNullOrEmpty(settings?.ConnectionString)
                ? GetDirectoryEntry(new ADConnectionString(serverName.SanitiseLDAPServerName(), domainName).LDAPConnectionString, username, password)
                : settings.MakeEntry(username, password);

        }

        public static DirectoryEntry GetDirectoryEntry(string ldapPath, string username, string password)
        {
            // Both credentials must be non-empty and differ from RedactedSetting; if either fails,
            // the entry binds with the calling process's security context instead.
            return username != RedactedSetting && password != RedactedSetting && !string.IsNullOrEmpty(username) && !string.IsNullOrEmpty(password) ?
                new DirectoryEntry(ldapPath, username, password) :
                new DirectoryEntry(ldapPath);
                
        }
        public static bool IsActiveDirectoryDisabled(ApplicationDataDLL.clsTaltetraSettings taltetraSettings)
        {
            // AD counts as disabled only when computer, domain and advanced connection string are
            // all empty; any one of them set enables it.
            return string.IsNullOrEmpty(taltetraSettings.ActiveDirectoryComputer)
                && string.IsNullOrEmpty(taltetraSettings.ActiveDirectoryDomain)
                && string.IsNullOrEmpty(taltetraSettings.AdvancedActiveDirectorySettings?.ConnectionString);
        }

        public static DirectoryEntry DirectoryEntryFromServerAndPath(string serverName, string pathName, string username, string password)
        {
            // Unlike the domain-based builders, the path name is appended verbatim after the
            // sanitised server name.
            return GetDirectoryEntry("LDAP://" + serverName.SanitiseLDAPServerName() + "/" + pathName, username, password);
        }

        public static DirectoryEntry DirectoryEntryFromDomainController()
        {
            try
            {
                // Locates a controller for the domain of the current security context and binds to
                // it on the LDAPS port.
                var directoryContext = new DirectoryContext(DirectoryContextType.Domain);
                var domainController = Domain.GetDomain(directoryContext).FindDomainController();
                var entry = new DirectoryEntry("LDAP://" + domainController.Name + ADConnectionString.LDAPSPortSuffix);

                //Test that the domain controller is authenticated.
                using (var ds = new DirectorySearcher(entry, "(sAMAccountName=" + Environment.MachineName + "$)"))
                {
                    ds.FindOne();
                }

                return entry;
            }
            catch (Exception ex)
            {
                Log.Error("Error getting DirectoryEntry from DomainController: ", ex);
            }

            // On failure callers get an unbound default entry rather than null.
            return new DirectoryEntry();
        }

        public static DirectoryEntry DirectoryEntryForFQDN(string fqdn)
        {
            return new DirectoryEntry("LDAP://" + fqdn.DecomposeFQDNToLDAPConnectionString());
        }

        public static IEnumerable<string> GetOusFromConnectionString(string connectionString)
        {
            return connectionString.ToLower().Split('/')
                .Last()
                .ADSplit(',', '\\')
                .Where(c => c.Contains("ou="))
                .Select(s => s.Replace("ou=", ""));
        }

        /// <summary>
        /// Splits on splitCharacter except where it follows escapeCharacter; the escape character
        /// is dropped and the next character kept literally. Example: "a\,b,c" with ',' and '\'
        /// yields "a,b" and "c".
        /// </summary>
        public static IEnumerable<string> ADSplit(this string toSplit, char splitCharacter, char escapeCharacter, StringSplitOptions options = StringSplitOptions.None)
        {
            if(string.IsNullOrEmpty(toSplit))
            {
                yield break;
            }
            var sb = new System.Text.StringBuilder();
            var nextCharacterIsEscaped = false;
            foreach (var c in toSplit)
            {
            
                // A doubled escape character yields one literal escape character, since the second
                // is appended while the flag is set.
                if (c == escapeCharacter && !nextCharacterIsEscaped)
                {
                    nextCharacterIsEscaped = true;
                }
                else if (c == splitCharacter && !nextCharacterIsEscaped)
                {
                    var toReturn = sb.ToString();
                    // Empty segments between consecutive separators are kept unless
                    // RemoveEmptyEntries is passed.
                    if (options != StringSplitOptions.RemoveEmptyEntries || !string.IsNullOrEmpty(toReturn))
                    {
                        yield return sb.ToString();
                    }
                    sb.Clear();
                }
                else
                {
                    sb.Append(c);
                    nextCharacterIsEscaped = false;
                }
            }

            // A trailing empty segment is never returned, whatever the options, so "a," yields
            // only "a".
            if (sb.Length > 0)
            {
                yield return sb.ToString();
            }
        }
    }
}
