using System.Collections.Generic;
using Newtonsoft.Json.Linq;

namespace MsmProfiles
{
    public class ProfileSchemeStore : ISettingsMappings
    {
        public ProfileScheme Scheme = new ProfileScheme
        {
            SchemeVersion = 1,
            SettingsGroupHandlers = new Dictionary<string, HandlerScheme>
            {
                {
                    "Mail Server", new HandlerScheme
                    {
                        Handler = "NamedPipeCommandHandler",
                        Metadata = JObject.FromObject(new NamedPipeCommandHandlerScheme
                        {
                            NamedPipeCommand = "SETTINGS_MAILSERVERSETTINGS", NamedPipeArgumentCount = 6,
                            NamedPipeArgumentMapping = new List<ProfileSettingScheme>
                            {
                                new ProfileSettingScheme
                                {
                                    ProfileSettingName = "Mail server address/hostname",
                                    TaltetraSettingsPropertyChain = "EmailsServerSettings.ServerAddress",
                                    NamedPipeArgumentPosition = 0
                                },
                                new ProfileSettingScheme
                                {
                                    ProfileSettingName = "SMTP Port",
                                    TaltetraSettingsPropertyChain = "EmailsServerSettings.Port",
                                    NamedPipeArgumentPosition = 1
                                },
                                new ProfileSettingScheme
                                {
                                    ProfileSettingName = "Account Name/Email Address",
                                    TaltetraSettingsPropertyChain = "EmailsServerSettings.Username",
                                    NamedPipeArgumentPosition = 2
                                },
                                new ProfileSettingScheme
                                {
                                    ProfileSettingName = "Account Password",
                                    TaltetraSettingsPropertyChain = "EmailsServerSettings.Password",
                                    NamedPipeArgumentPosition = 3
                                },
                                new ProfileSettingScheme
                                {
                                    ProfileSettingName = "Sender",
                                    TaltetraSettingsPropertyChain = "EmailsServerSettings.MailFrom",
                                    NamedPipeArgumentPosition = 4
                                },
                                new ProfileSettingScheme
                                {
                                    ProfileSettingName = "Enable TLS/SSL Authentication",
                                    TaltetraSettingsPropertyChain = "EmailsServerSettings.UseSSLEncryption",
                                    NamedPipeArgumentPosition = 5
                                }
                            }
                        })
                    }
                }
            }
        };
    }
}
