namespace ApplicationDataDLL
{
    /// <summary>Connection state of a client as the server reports it.</summary>
    public enum StatusType
    {
        Unknown,
        Online,
        Connected = Online,
        StatusOK = Online,
        STATUS_CONNECTED = Online,
        UnableToLog,
        STATUS_UNKNOWN,
        STATUS_OFFLINE,
        STATUS_DISABLED,
    }

    public enum ClientType
    {
        Student,
        Staff,
        Mobile,
    }

    public enum OperatingSystemType
    {
        Windows,
        macOS,
        Chrome,
        ChromeOS,
    }

    /// <summary>A yes/no answer of a setting; Allow and Deny are the same answers under the names access rights use.</summary>
    public enum AnswerType
    {
        No = 0,
        Yes = 1,
        Deny = No,
        Allow = Yes,
        Websites = 2,
    }

    /// <summary>
    /// What a group member's name is matched against. The members and values are those the groups'
    /// XML carries (as 050's GPS reads it); the short names the server's code uses stand for them.
    /// </summary>
    public enum FilterType
    {
        Computer_Name,
        Username,
        Full_Name,
        AD_Group,
        IP_Address,
        MAC_Address,
        Operating_System,
        Taltetra_Version,
        Host_Name,
        Windows_Session_ID,
        Type_Of_Client,
        Domain_Name,
        PinGroupMember,
        Public_IP,
        ftCOMPUTER = Computer_Name,
        ftUSER = Username,
        Computer = Computer_Name,
        ComputerName = Computer_Name,
        DEVICE = Computer_Name,
    }

    /// <summary>Whether a policy of a group is in force.</summary>
    public enum PolicyState
    {
        Disabled = 0,
        Enabled = 1,
        Scheduled = 2,
        Off = Disabled,
        LOADED = Enabled,
    }

    /// <summary>Actions a policy's action list performs, as the policies' XML names them.</summary>
    public enum PolicyActionType
    {
        Nothing_Set,
        Mute_Sound,
        Disable_Printing,
        Run_File,
        Lock_Screen,
        Disable_Internet,
        Shutdown_Computer,
        Logoff_User,
        Disable_Removable_Media,
        Wake_On_Lan,
        Mimic_Script,
        Force_Google_Safe_Search,
        Perform_Inventory,
        Logon_User,
        Hibernate,
        Standby,
        Turn_Off_Monitor,
        Youtube_Edu_Redirect,
        Send_Msg,
        Enable_USB_Management,
        Encrypted_USB_Drives_Only,
        Disable_Monitoring,
        LockScreen = Lock_Screen,
        InternetDisabled = Disable_Internet,
    }

    /// <summary>Settings a policy's settings list applies to its groups, as the policies' XML names them.</summary>
    public enum GroupSettingType
    {
        HideWorkstationIcon,
        HideWinlogonApp,
        LowHDWarning,
        AlertConsolesWhenUserLogsOn,
        LockScreenWhenCableOut,
        ShutdownPCIfIdleFor,
        LogOffPCIfIdleFor,
        DenyMultipleLogons,
        PerformActionOnMinorViolation,
        PerformActionOnModerateViolation,
        PerformActionOnSevereViolation,
        HideRunConsoleMenuItem,
        DisableWorkstation,
        NewProxySettings,
        AllowConsoleToBypassLowAndMediumGroupBlockingPolicies,
        OnlyFilterIEWebTraffic,
        DoNotShowBatteryLevelWarning,
        HideLayeredWindowsWhenRemoteControlling,
        DisablePCredit,
        DenyRemoteViewingAndControl,
        ShowFloatForm,
        UseV2Proxy,
        HideDesktopShortcut,
        ShowAUP,
        WatermarkEachPrintedPage,
        UseYouIDSSI,
        HidePinGroupJoinButton,
        PerformGroupActionsForPolicy,
        FullScreenViewingOnChromebook,
        PowerOffType,
        RemoteViewAndControlAllowed,
    }

    /// <summary>Which personal groups a console user may open.</summary>
    public enum PersonalGroupAccessType
    {
        AllGroups,
        AllPersonalGroups,
    }

    /// <summary>The groups the server keeps for itself; clsBuiltInGroupGUIDS gives each its fixed GUID.</summary>
    public enum BuiltInGroups
    {
        DisabledInternet,
        RemoteControlCSEnforceNoInternet,
        LockComputers,
        BlockKeyboardAndMouse,
        LockedScreensUsers,
        LockedScreensComputers,
        InternetDisabledUsers,
        InternetDisabledComputers,
        PrintingDisabledUsers,
        PrintingDisabledComputers,
        MutedSoundUsers,
        MutedSoundComputers,
        RemovableMediaDisabledUsers,
        RemovableMediaDisabledComputers,
        MonitoringDisabledUsers,
        MonitoringDisabledComputers,
    }

    /// <summary>Kind of group a client log row is filed under.</summary>
    public enum LogGroupType
    {
        EntireNetwork,
        UserGroup,
        ComputerGroup,
    }
}
