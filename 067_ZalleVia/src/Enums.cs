namespace ZalleVia
{
    /// <summary>
    /// Enum values representing the defined usage actions in this application
    /// </summary>
    public enum ActionName
    {
        ReenableActionEnable,
        ReenableActionIgnore,
        LogLevelDebug,
        LogLevelInfo,
        LogLevelWarning,
        LogLevelErrorsOnly,
        LoadAddinSelected,
        LoadAddinCleared,
        AutomaticTroubleshootingSelected,
        AutomaticTroubleshootingCleared,
        ResumeReEnablingAll,
        ManualReenableActionEnable,
        SetOptimizeForCompatibility,
    }

    /// <summary>
    /// Status of why a given Add-in should not be disabled
    /// NOTE: However, these values are serialized into traylog.txt
    /// DO NOT CHANGE ORDERING
    /// </summary>
    public enum DoNotDisableAddinList
    {
        None,
        BootLoad,
        DemandLoad,
        Crash,
        FolderSwitch,
        BeforeFolderSwitch,
        ItemOpen,
        IterationCount,
        Shutdown,
        CrashButAllowed,
        CrashButUserSaidNo,
    }
}
