using GarneRo.Core;

namespace TaltetraCommon
{
    /// <summary>
    /// A directory entry picked in the AD browser; sent back to the console as XML.
    /// </summary>
    public class clsAdEntry
    {
        public string LDAPpathname;
    }

    /// <summary>
    /// What the console asks of the AD browse dialog (BROWSE_AD_GROUPS); sent to the user's
    /// session as XML.
    /// </summary>
    public class clsAdBrowserParams
    {
        public string m_TitleText;
        public string m_TitleInformationText;
        public bool m_Multiselect;
        public bool m_OnlyShowGroups;
        public string m_Domain;
        public string m_ADComputer;
        public string m_NoADSettingsFound;
        public string m_PleaseWait;
        public string m_CannotConnect;

        public AdvancedActiveDirectorySettings AdvancedSettings { get; set; }
    }
}
