using System;
using System.Linq;
using MsmProfiles;

namespace CyviVik
{
    /// <summary>A value of the server's settings by its property chain, e.g. "EmailsServerSettings.MailFrom"; a name the settings lack fails.</summary>
    public class TaltetraSettingsRetriever : ISettingsRetriever
    {
        private readonly Func<object> _settings;

        public TaltetraSettingsRetriever(Func<object> settings)
        {
            _settings = settings;
        }

        public object GetSetting(string identifier)
        {
            return identifier.Split('.').Aggregate(_settings(), (owner, name) => owner.GetType().GetProperty(name).GetValue(owner));
        }
    }
}
