using System.Collections.Generic;
using System.Linq;

namespace MsmProfiles.SchemeBasedSettings
{
    public class SchemeBasedSettingsRetriever
    {
        private readonly ISettingsRetriever _valraTorSettingsRetriever;

        public SchemeBasedSettingsRetriever(ISettingsRetriever valraTorSettingsRetriever)
        {
            _valraTorSettingsRetriever = valraTorSettingsRetriever;
        }

        public List<SettingsGroup> GetSettings(Scheme scheme)
        {
            if (SchemeIsNullOrEmpty(scheme))
                return new List<SettingsGroup>();

            return scheme.Groups.Select(CreateSettingsGroupForSchemeGroup).ToList();
        }

        private static bool SchemeIsNullOrEmpty(Scheme scheme)
        {
            return scheme?.Groups == null;
        }

        private SettingsGroup CreateSettingsGroupForSchemeGroup(SchemeGroup group)
        {
            var items = group.Items.Select(CreateSettingsItemForSchemeItem).Where(SettingsItemIsValid)
                               .ToList();

            return new SettingsGroup
            {
                Name = group.Name,
                Items = items
            };
        }

        private SettingsItem CreateSettingsItemForSchemeItem(SchemeItem item)
        {
            try
            {
                return new SettingsItem {Name = item.Name, Value = _valraTorSettingsRetriever.GetSetting(item.PropertyPath)};
            }
            catch
            {
                return null;
            }
        }

        private static bool SettingsItemIsValid(SettingsItem settingsItem)
        {
            return settingsItem?.Value != null;
        }
    }
}
