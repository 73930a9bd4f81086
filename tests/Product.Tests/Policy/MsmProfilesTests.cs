using System;
using System.Collections.Generic;
using System.Linq;
using MsmProfiles;
using MsmProfiles.SchemeBasedSettings;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Product.Tests.Policy
{
    public class MsmProfilesTests
    {
        private class Settings : ISettingsRetriever
        {
            public readonly Dictionary<string, object> Values = new Dictionary<string, object>
            {
                { "EmailsServerSettings.ServerAddress", "mail.school.test" }, { "EmailsServerSettings.Port", 25 },
                { "EmailsServerSettings.Username", "admin" }, { "EmailsServerSettings.Password", "pw" },
                { "EmailsServerSettings.MailFrom", "alerts@school.test" }, { "EmailsServerSettings.UseSSLEncryption", false },
            };

            public object GetSetting(string identifier) => Values[identifier];
        }

        private readonly List<string> _commands = new List<string>();
        private readonly List<string> _locked = new List<string>();

        private ProfileApplicator Applicator() =>
            new ProfileApplicator(new[] { new NamedPipeHandler(c => { _commands.Add(c); return "OK"; }, new Settings()) },
                new SettingsProtector(s => _locked.AddRange(s), () => _locked));

        private static Profile MailProfile(string group = "Mail Server") => new Profile
        {
            Id = "1", Name = "Mail",
            Settings = new[] { new ProfileSettings { Name = group, Settings = new[] {
                new ProfileSetting { Name = "SMTP Port", Value = 587 }, new ProfileSetting { Name = "Enable TLS/SSL Authentication", Value = true } } } }
        };

        [Fact]
        public void ApplyProfile_SendsThePipeCommandWithProfileValuesOverCurrentSettings()
        {
            var result = Applicator().ApplyProfile(MailProfile(), new ProfileSchemeStore().Scheme);

            Assert.True(result.Success);
            Assert.Equal("SETTINGS_MAILSERVERSETTINGS\u0002mail.school.test\u0001587\u0001admin\u0001pw\u0001alerts@school.test\u0001True", _commands.Single());
        }

        [Fact]
        public void ApplyProfile_RefusesLockedSettings_OverwriteLocksAndApplies()
        {
            _locked.Add("Mail Server:SMTP Port");
            var refused = Applicator().ApplyProfile(MailProfile(), new ProfileSchemeStore().Scheme);
            Assert.False(refused.Success);
            Assert.Contains("'Mail Server'", refused.Description);
            Assert.Empty(_commands);

            var applied = Applicator().OverwriteApplyProfile(MailProfile(), new ProfileSchemeStore().Scheme);
            Assert.True(applied.Success);
            Assert.Single(_commands);
            Assert.Contains("Mail Server:Enable TLS/SSL Authentication", _locked);
        }

        [Fact]
        public void ApplyProfile_RejectsGroupsTheSchemeDoesNotKnow()
        {
            var result = Applicator().ApplyProfile(MailProfile("Proxy"), new ProfileSchemeStore().Scheme);
            Assert.False(result.Success);
            Assert.Contains("'Proxy' is not recognised", result.Description);
            Assert.Empty(_commands);
        }

        [Fact]
        public void ApplyProfile_ReportsPartialApplyWhenTheSchemeArgumentCountIsWrong()
        {
            var scheme = new ProfileSchemeStore().Scheme;
            scheme.SettingsGroupHandlers["Mail Server"].Metadata["NamedPipeArgumentCount"] = 7;

            var result = Applicator().ApplyProfile(MailProfile(), scheme);
            Assert.True(result.Success);
            Assert.StartsWith("Partially applied profile.", result.Description);
            Assert.EndsWith("Settings did not match expected format for 'Mail Server'", result.Description);
            Assert.Empty(_commands);
        }

        [Fact]
        public void GetSettings_ReadsSchemeItemsAndDropsUnknownOrNullOnes()
        {
            var settings = new Settings();
            settings.Values["EmailsServerSettings.MailFrom"] = null;
            var scheme = new Scheme { Groups = new List<SchemeGroup> { new SchemeGroup { Name = "Mail", Items = new List<SchemeItem> {
                new SchemeItem { Name = "Port", PropertyPath = "EmailsServerSettings.Port" },
                new SchemeItem { Name = "From", PropertyPath = "EmailsServerSettings.MailFrom" },
                new SchemeItem { Name = "Nope", PropertyPath = "Missing.Property" } } } } };

            var group = new SchemeBasedSettingsRetriever(settings).GetSettings(scheme).Single();
            Assert.Equal("Mail", group.Name);
            Assert.Equal(25, group.Items.Single(i => i.Name == "Port").Value);
            Assert.Single(group.Items);
            Assert.Empty(new SchemeBasedSettingsRetriever(settings).GetSettings(new Scheme()));
        }
    }
}
